' Stand-in for the host program's library J2: the event arguments, errors, date and text helpers
' and the XLSX import that the plug-in and the example host use. ImportXLSX reads the sheet
' through the ExcelDataReader package.

Namespace J2

    Public Module Extensions
        <Extension>
        Public Function FormatWith(ByVal Format As String, ByVal ParamArray Args() As Object) As String
            Return String.Format(Format, Args)
        End Function

        <Extension>
        Public Function IsNullOrEmpty(ByVal Value As String) As Boolean
            Return String.IsNullOrEmpty(Value)
        End Function

        <Extension>
        Public Function Left(ByVal Value As String, ByVal Length As Integer) As String
            Return Strings.Left(Value, Length)
        End Function

        <Extension>
        Public Function LastWriteTime(ByVal oAssembly As System.Reflection.Assembly) As Date
            Return New FileInfo(oAssembly.Location).LastWriteTime
        End Function

        <Extension>
        Public Function AssemblyVersion(ByVal oAssembly As System.Reflection.Assembly) As Version
            Return oAssembly.GetName.Version
        End Function
    End Module

    Public Module mod_DateTime
        Public Function myGetDateTime() As Date
            Return Date.Now
        End Function
    End Module

    Public Module DateExtensions
        ''' <summary>Year-first date text, which sorts in date order.</summary>
        <Extension>
        Public Function SortableDateFormat(ByVal Value As Date) As String
            Return Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module

    Public Module J2ImportExport
        ''' <summary>
        ''' Reads the first worksheet: its first row names the columns, every later row is a DataRow,
        ''' each cell as text in the current culture and a blank cell as "".
        ''' </summary>
        Public Function ImportXLSX(ByVal FileName As String) As DataTable
            Dim oDataTable As New DataTable
            Using oStream As New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                  oReader = ExcelDataReader.ExcelReaderFactory.CreateOpenXmlReader(oStream)
                If oReader.Read() Then
                    For i = 0 To oReader.FieldCount - 1
                        oDataTable.Columns.Add(Convert.ToString(oReader.GetValue(i), Globalization.CultureInfo.CurrentCulture))
                    Next
                End If
                While oReader.Read()
                    Dim oRow = oDataTable.NewRow
                    For i = 0 To oDataTable.Columns.Count - 1
                        oRow(i) = Convert.ToString(oReader.GetValue(i), Globalization.CultureInfo.CurrentCulture)
                    Next
                    oDataTable.Rows.Add(oRow)
                End While
            End Using
            Return oDataTable
        End Function
    End Module

    Namespace J2Errors
        Public Class myAppException
            Inherits Exception

            Public Sub New(ByVal Message As String)
                MyBase.New(Message)
            End Sub
        End Class
    End Namespace

    Namespace J2EventArg
        Public Delegate Sub ReturnObjectEventHandler(ByVal sender As Object, ByVal e As ReturnObjectEventArgs)

        ''' <summary>
        ''' Asks the host for a value: RequestObject is what is asked for, ReturnObject the answer;
        ''' Cancel tells that the host has none.
        ''' </summary>
        Public Class ReturnObjectEventArgs
            Inherits CancelEventArgs

            Public ReadOnly Property RequestObject As Object
            Public Property ReturnObject As Object

            Public Sub New(ByVal RequestObject As Object)
                Me.RequestObject = RequestObject
            End Sub
        End Class
    End Namespace

End Namespace
