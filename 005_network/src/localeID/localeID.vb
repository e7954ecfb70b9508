' Holds the Windows locale identifier 2052, which is Chinese as used in China.
Namespace localeID

Public Module localeID

    Public Const zh_cn As Int32 = 2052
End Module


End Namespace
