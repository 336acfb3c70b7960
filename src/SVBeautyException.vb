''' <summary>
''' A fault in one row of the stock sheet: PreProcess logs its Message and goes on with the next row.
''' </summary>
Public Class SVBeautyException
    Inherits Exception
End Class
