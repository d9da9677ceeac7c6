' Stand-in for the enumerations of the ERP host's boUDOExt library that the extensions pass.

''' <summary>Which table of a business object: 1 its header, 12, 13, ... its child tables in order.</summary>
Public Enum et_ArrayOffset
    eao_ArrayBase1 = 1
    eao_ArrayBase12 = 12
    eao_ArrayBase13 = 13
End Enum

Public Enum et_QRYOpType
    qot_EQUAL = 1
End Enum

Public Enum et_WarningLevel
    eWlWarning = 1
End Enum
