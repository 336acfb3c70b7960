''' <summary>
''' A fault in one row of the stock sheet: PreProcess logs its text (e) and goes on with the next row.
''' </summary>
Public Class SVBeautyException
    Inherits Exception

    Public ReadOnly Property e As String

    Public Sub New(ByVal e As String)
        MyBase.New(e)
        Me.e = e
    End Sub
End Class
