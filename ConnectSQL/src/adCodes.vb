''' <summary>
''' ADO data type and cursor codes that DataTableCOM converts between ADO recordsets and tables.
''' </summary>
Public Enum adCodes
    adInteger = 3
    adBigInt = 20
    adBoolean = 11
    adChar = 129
    adWChar = 130
    adVarWChar = 202
    adVarChar = 200
    adBSTR = 8
    adDecimal = 14
    adCurrency = 6
    adNumeric = 131
    adDate = 7
    adDBDate = 133
    adDBTime = 134
    adDBTimeStamp = 135
    adDouble = 5
    adSingle = 4
    adUnsignedBigInt = 21
    adUnsignedInt = 19
    adUnsignedSmallInt = 18
    adUnsignedTinyInt = 17
    adOpenStatic = 3
    adLockBatchOptimistic = 4
End Enum
