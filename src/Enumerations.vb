''' <summary>
''' Values are implicit from 0, so inserting a member renumbers the ones after it.
''' </summary>
Public Enum BarCodeMode
    bcmCode39
    bcmUpc
End Enum
Public Enum EnumAppType
    SSSMFRE = 0 ''自助售货单机模式
    SSSMNOR = 1 ''普通单枪模式
    SSSMVIP = 2 ''VIP单枪模式
    SPOSNOR = 3 ''普通单枪 pos 模式

    NSSMNOR = 4 ''普通 双枪 模式
    NPOSNOR = 5 ''普通 双枪 pos模式

    WSSMNOR = 6 ''C/S 单枪模式
    WPOSNOR = 7 ''C/S POS单枪模式

    WSADMIN = 8 ''C/S 管理
    VVADMIN = 9 ''VIP 卡充值
End Enum

Public Enum EnumDbType
    DbType_RemoteSql = 0
    DbType_LocalSql = 1
    DbType_LocalMdb = 2
End Enum

Public Enum EnumKcbdType
    ''' <summary>
    ''' Zero is the value an uninitialized variable of this type holds.
    ''' </summary>
    NONE = 0 ''NONE
    SPCGJH = 1 '商品采购  库存数量加 库存成本加
    SPXSCH = 2 '商品销售出货 库存数量减
    SPKCBS = 3 '商品库存报损
    SPKCBY = 4 '商品库存保溢
    SPKCPD = 5 '商品库存盘点
    SPCGTH = 6 '商品采购退货
    SPPFCH = 7 '商品批发出货
    SPPFTH = 8 '商品批发退货
    SPXSTH = 9 '商品销售退货
End Enum
