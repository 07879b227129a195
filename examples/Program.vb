Imports System.Drawing
Imports PCLASS_B001.pub

Module Program
    Sub Main()
        Dim comm As New clsTComm
        Console.WriteLine("Document ID: " & comm.GetCZID("XSD"))

        Dim data As New clsTData
        ' The ADO type found for nvarchar is fed into the Access mapping, so the Access name is
        ' reached through ADO.
        Console.WriteLine("SQL Server nvarchar is ADO " & data.GetDataTypeMsSql2Ado("nvarchar") &
                          ", Access " & data.GetDataTypeAdo2Access(data.GetDataTypeMsSql2Ado("nvarchar")))

        Dim bar As New clsTBarCode
        bar.SetBarCodePara("690123456789", 40, 110, BarCodeMode.bcmUpc)
        Dim strPng As String = IO.Path.Combine(IO.Path.GetTempPath(), "upc-690123456789.png")
        ' The bitmap uses the same 110 and 40 passed to SetBarCodePara, so the drawing and the
        ' image share one size.
        Using bmp As New Bitmap(110, 40)
            Using g As Graphics = Graphics.FromImage(bmp)
                ' A new bitmap starts transparent, so it is filled white to give the bars a
                ' background.
                g.Clear(Color.White)
                bar.PrintBarCode(g, BarCodeMode.bcmUpc)
                bar.PrintUpcText(g, "690123456789")
            End Using
            bmp.Save(strPng, Imaging.ImageFormat.Png)
        End Using
        Console.WriteLine("UPC barcode: " & strPng)
    End Sub
End Module
