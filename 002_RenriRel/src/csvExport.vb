Public Class csvExport
End Class

Public Enum iDealType
    SystemConfiguration
End Enum
