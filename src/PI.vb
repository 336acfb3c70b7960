' Turns a local .xlsx spreadsheet into inter-company exchange XML for a supplier purchase
' transaction. PreProcessData checks that the input reader wraps a file with an .xlsx extension
' and passes its path to PreProcessStockData. That method loads the "General" settings through
' SettingsAction, asks the host for an exchange rate through GetExchangeRate, reads the sheet and
' builds three XML trees. EditSettings uses the same SettingsAction load, shows the settings
' through PropertyGridSettings and saves them only when the handler clears Cancel.
Imports System.ComponentModel
Imports IBSPI
Imports J2BasePI
Imports J2
Imports J2.J2Errors
Imports J2.DateExtensions
Imports J2.mod_DateTime

''' <summary>
''' Its only lazily built state is the context menu; settings are reloaded from the host on every
''' import and every edit.
''' </summary>
Public Class PI
    Implements IInterCompanyDataExchangePreProcessor, iJ2BasePI, IIBSPI, iJ2BaseSettingsPI
    Implements iLogMessages

    Public Event LogMessage(ByVal Sender As Object, ByVal [Message] As String) Implements iLogMessages.LogMessage
    Public Event GetExchangeRate As J2.J2EventArg.ReturnObjectEventHandler Implements IInterCompanyDataExchangePreProcessor.GetExchangeRate

    Public ReadOnly Property FileDialogFilter As String Implements IIBSPI.FileDialogFilter
        Get
            Return "Spreadsheet (*.xlsx)|*.xlsx"
        End Get
    End Property

    Public ReadOnly Property FileLocation As enumFileLocation Implements IIBSPI.FileLocation
        Get
            Return enumFileLocation.LocalFile
        End Get
    End Property

    ''' <summary>
    ''' Only assigned here, so the reported type stays OrigExport for the instance's lifetime.
    ''' </summary>
    Private _PreProcessorType As enumPreProcessorType = enumPreProcessorType.OrigExport
    Public ReadOnly Property PreProcessorType As enumPreProcessorType Implements IInterCompanyDataExchangePreProcessor.PreProcessorType
        Get
            Return _PreProcessorType
        End Get
    End Property

    Private _ContextMenuStrip As System.Windows.Forms.ContextMenuStrip = Nothing

    ''' <summary>
    ''' The reader's content is not read; only the path of its underlying FileStream is taken, and
    ''' the spreadsheet import reopens the file by name.
    ''' </summary>
    Public Function PreProcessData(ByVal oDataStream As System.IO.StreamReader, ByVal oDataStream2 As System.IO.StreamReader, ByVal SupplierCode As String) As Dictionary(Of String, XElement) Implements IInterCompanyDataExchangePreProcessor.PreProcess
        If oDataStream Is Nothing Then Throw New Exception("DataStream is empty!")

        If oDataStream IsNot Nothing Then
            ' Matches on the simple type name, ignoring case, so a base stream such as a
            ' MemoryStream falls to the NotImplementedException below.
            If oDataStream.BaseStream.GetType.Name.ToUpperInvariant = GetType(System.IO.FileStream).Name.ToUpperInvariant Then
                Dim oFileInfo As New System.IO.FileInfo(CType(oDataStream.BaseStream, System.IO.FileStream).Name)
                ' The extension includes the dot and ignores case, so "Stock.XLSX" passes while
                ' "Stock.xls" is rejected with its extension in the message.
                If oFileInfo.Extension.Equals(".xlsx", StringComparison.InvariantCultureIgnoreCase) Then
                    Return PreProcessStockData(oFileInfo.FullName, SupplierCode)
                Else
                    Throw New NotImplementedException("Files of extension type '{0}' are not implemented!".FormatWith(oFileInfo.Extension))
                End If
            Else
                Throw New NotImplementedException("Data Streams of type '{0}' are not implemented!".FormatWith(oDataStream.BaseStream.GetType.FullName))
            End If

        Else
            Throw New myAppException("No import file!")
        End If

    End Function

    ''' <summary>
    ''' Returns exactly three entries, "StockBC", "Stocks" and "Transaction2", each key matching its
    ''' element's root name. Settings and rate are fetched before the file is opened, so a missing
    ''' settings handler or a cancelled rate request fails before any spreadsheet work.
    ''' </summary>
    Private Function PreProcessStockData(ByVal ImportFileName As String, ByVal SupplierCode As String) As Dictionary(Of String, XElement)
        Dim _Settings As clsPluginSettings = Nothing
        Dim oSettingArgs As New J2BasePI.PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.Load, .Plugin = Me, .SettingName = "General"}
        ' Handlers fill SettingValue on this args object; RaiseSettingAction throws when no
        ' handler is attached.
        RaiseSettingAction(oSettingArgs)

        If oSettingArgs.SettingValue IsNot Nothing Then
            _Settings = clsPluginSettings.DeserializeFromXML(oSettingArgs.SettingValue)
        Else
            Throw New Exception("Could not get Settigns for this Plugin!")
        End If

        ' The rate is requested for SourceCurrency, the same code written to THCurrency, so the
        ' header's rate and currency agree.
        Dim ExchangeRequestArgs As New J2.J2EventArg.ReturnObjectEventArgs(_Settings.SourceCurrency)
        RaiseEvent GetExchangeRate(Me, ExchangeRequestArgs)
        If ExchangeRequestArgs.Cancel Then Throw New Exception("Did not get Exchange Rate for '{0}'".FormatWith(_Settings.SourceCurrency))
        ' The host must put a boxed Decimal in ReturnObject; any other type makes DirectCast throw
        ' InvalidCastException.
        Dim _ExchangeRate As Decimal = DirectCast(ExchangeRequestArgs.ReturnObject, Decimal)

        Dim oDataTable As DataTable
        If ImportFileName.EndsWith("xlsx", StringComparison.InvariantCultureIgnoreCase) Then
            oDataTable = J2.J2ImportExport.ImportXLSX(ImportFileName)
        Else
            Throw New NotImplementedException("Can only import files of type XLSX!")
        End If

        Dim xmlTransaction = New XElement("Transaction2", "")
        xmlTransaction.Add(New XElement("Ledger", "P"))

        Dim xmlTransactionHeader As XElement = New XElement("TransactionHeader", "")

        With xmlTransactionHeader
            .Add(New XElement("THTranCode", "PI"))
            .Add(New XElement("THDate", SortableDateFormat(myGetDateTime)))
            .Add(New XElement("THExtRef", ""))
            .Add(New XElement("THCSCode", SupplierCode))
            ' Empty placeholder, replaced after the loop by the sum of the line totals.
            .Add(New XElement("THTotValueTIF", ""))
            .Add(New XElement("THCurrency", _Settings.SourceCurrency))
            .Add(New XElement("THExchRate", _ExchangeRate))
        End With

        Dim _TotalLineValue As Decimal = 0

        Dim TransactionLines As New XElement("TransactionLines")
        Dim xmlStockBC = New XElement("StockBC", "")
        Dim xmlStocks = New XElement("Stocks", "")
        ' One-based count that also counts rows whose processing later fails, so RowNo stays tied
        ' to sheet position.
        Dim RowCount As Integer = 0
        ' Columns are read by position: 0 stock code, 1 the StockBC code, 2 description, 3
        ' quantity, 4 selling price, 7 line total, 9 price; a sheet with fewer than ten columns
        ' throws from the indexer.
        For Each _Row As DataRow In oDataTable.Rows
            Try
                RowCount += 1
                ' A StockBC row is written only when column 1 has non-blank text; the Stocks row
                ' and transaction line are written for every row.
                If Not _Row(1).ToString.Trim.IsNullOrEmpty Then
                    xmlStockBC.Add(New XElement("Row",
                                                New XElement("SBCCode", _Row(1).ToString.Trim),
                                                New XElement("SBCStkCode", _Row(0).ToString.Trim),
                                                New XElement("SBCType", "S")))
                End If
                ' Added before the transaction line, so if a later step in the same row throws the
                ' caught exception type, these stock rows stay in the output while the line is
                ' skipped.
                xmlStocks.Add(New XElement("Row",
                                                New XElement("StkCode", _Row(0).ToString.Trim),
                                                New XElement("StkDesc", _Row(2).ToString.PadRight(40).Left(40).Trim),
                                                New XElement("StkSelling1", _Row(4).ToString.Trim.Replace("-", "")),
                                                New XElement("StkTaxCode", "VF"),
                                                New XElement("StkNomCOGS", _Settings.NominalCOGSDefault),
                                                New XElement("StkNomIncome", _Settings.NominalIncomeDefault),
                                                New XElement("StkNomAsset", _Settings.NominalAssetDefault),
                                                New XElement("StkNomWIP", _Settings.NominalWIPDefault)))

                Dim xmlTransactionLine As New XElement("Item")

                xmlTransactionLine.Add(New XAttribute("OrigICDERefCode", _Row(0).ToString.Trim))
                With xmlTransactionLine
                    ' Zero-based and four digits wide: the first row gives "0000", the twelfth
                    ' "0011".
                    .Add(New XElement("RowNo", (RowCount - 1).ToString("D4")))
                    ' Stored as text, so XElement escapes the angle brackets when serialized.
                    .Add(New XElement("Code", "<Update>"))
                    .Add(New XElement("Location", _Settings.LocationCode))
                    ' Hyphens are stripped but, unlike the stock fields, the value is not trimmed;
                    ' "-3" becomes "3".
                    .Add(New XElement("Qty", _Row(3).ToString.Replace("-", "")))
                    .Add(New XElement("Price", _Row(9).ToString.Replace("-", "")))

                    ' With no location configured the element is removed rather than left empty;
                    ' Single relies on the one Location element added just above.
                    If _Settings.LocationCode.IsNullOrEmpty Then
                        .Elements("Location").Single.Remove()
                    End If
                End With

                Dim TotalValue As Decimal = 0
                ' Column 7 adds to the header total only when it parses as a Decimal under the
                ' current culture, so line totals "12.50" and "n/a" sum to 12.50.
                If Decimal.TryParse(_Row(7), TotalValue) Then
                    _TotalLineValue += TotalValue
                End If

                TransactionLines.Add(xmlTransactionLine)

            Catch ex As SVBeautyException
                RaiseEvent LogMessage(Me, ex.Message)
            End Try
        Next

        ' The empty total placeholder gives way to the sum of the line totals, in its position,
        ' before the header is attached.
        xmlTransactionHeader.Elements("THTotValueTIF").Single.ReplaceWith(New XElement("THTotValueTIF", _TotalLineValue))

        ' Capacity 3 matches the three entries added below.
        Dim oDictionary As New Dictionary(Of String, XElement)(3)
        oDictionary.Add("StockBC", xmlStockBC)
        oDictionary.Add("Stocks", xmlStocks)

        ' Attached only now, after its total was replaced, so the header precedes TransactionLines
        ' in document order.
        xmlTransaction.Add(xmlTransactionHeader)
        xmlTransaction.Add(TransactionLines)

        oDictionary.Add("Transaction2", xmlTransaction)

        Return oDictionary

    End Function
    Public Sub ExportTransaction(ByVal xmlExportData As XElement, ByVal Reference As String) Implements IInterCompanyDataExchangePreProcessor.ExportTransaction
        Throw New NotImplementedException("'ExportTransaction()' is not yet implemented in this plugin!")
    End Sub

    Private Sub PluginInitialized() Implements iJ2BasePI.PluginInitialized

    End Sub
    Public ReadOnly Property SortOrder() As Byte Implements iJ2BasePI.SortOrder
        Get
            Return 50
        End Get
    End Property
    Public ReadOnly Property Enabled() As Boolean Implements iJ2BasePI.Enabled
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property AboutAuthor() As String Implements iJ2BasePI.AboutAuthor
        Get
            Return "Contoso Software"
        End Get
    End Property
    Public ReadOnly Property AboutCopyright() As String Implements iJ2BasePI.AboutCopyright
        Get
            Return "© Contoso Software"
        End Get
    End Property
    Public ReadOnly Property AboutDescription() As String Implements iJ2BasePI.AboutDescription
        Get
            Return "CYVELIA Beauty Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property
    Public ReadOnly Property AboutFullName() As String Implements iJ2BasePI.AboutFullName
        Get
            Return "CYVELIA Beauty Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property
    Public ReadOnly Property AboutDate() As Date Implements iJ2BasePI.AboutDate
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.LastWriteTime
        End Get
    End Property
    Public ReadOnly Property AboutVersion() As System.Version Implements iJ2BasePI.AboutVersion
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.AssemblyVersion
        End Get
    End Property
    Public ReadOnly Property DLLFile() As String Implements iJ2BasePI.DLLFile
        Get
            Return New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName
        End Get
    End Property
    Public ReadOnly Property ContextMenuStrip() As System.Windows.Forms.ContextMenuStrip Implements iJ2BasePI.ContextMenuStrip
        Get
            ' Built on first access and cached, so the host gets the same menu with its single
            ' Settings item every time.
            If _ContextMenuStrip Is Nothing Then
                _ContextMenuStrip = New System.Windows.Forms.ContextMenuStrip

                _ContextMenuStrip.Items.Add("Settings", Nothing, Sub() EditSettings())
            End If
            Return _ContextMenuStrip
        End Get
    End Property

    Public ReadOnly Property ToolTipText() As String Implements iJ2BasePI.ToolTipText
        Get
            Return ("CYVELIA Beauty Inter-Company Data Exchange Pre-Processor")
        End Get
    End Property
    Public ReadOnly Property UID() As System.Guid Implements iJ2BasePI.UID
        Get
            ' Parses the same fixed literal on each call, so the plug-in's identity is constant
            ' across runs.
            Return System.Guid.Parse("8c0d463d-8974-46bb-b3bc-0f48228106e5")
        End Get
    End Property
    Public ReadOnly Property Logo() As System.Drawing.Image Implements iJ2BasePI.Logo
        Get
            Return My.Resources.SV_Beauty
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements iJ2BasePI.Name
        Get
            Return "CYVELIA Beauty Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    Public Event PropertyGridSettings(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements J2BasePI.iJ2BaseSettingsPI.PropertyGridSettings
    Public Event SettingsAction As J2BasePI.PluginSettingsEventHandler Implements J2BasePI.iJ2BaseSettingsPI.SettingsAction
    Public Property enuSettingsType As App_Library.enumPluginSettingsType = 0 Implements iJ2BaseSettingsPI.enuSettingsType
    Public Property GetSuffixName As String = "" Implements iJ2BaseSettingsPI.GetSuffixName

    ''' <summary>
    ''' SettingsActionEvent is the hidden delegate field VB generates for SettingsAction; it is
    ''' Nothing without subscribers, and raising a settings action then is treated as an error.
    ''' Handlers return results through e's properties.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As J2BasePI.PluginSettingsEventArgs)
        If SettingsActionEvent IsNot Nothing Then
            RaiseEvent SettingsAction(Me, e)
        Else
            Throw New Exception("Event 'SettingsAction' is not handled!")
        End If
    End Sub

    ''' <summary>
    ''' Unlike the import path, a missing SettingValue here ends quietly without showing or saving
    ''' anything.
    ''' </summary>
    Public Sub EditSettings() Implements J2BasePI.iJ2BaseSettingsPI.EditSettings
        Dim _Settings As clsPluginSettings = Nothing
        Dim oSettingArgs As New J2BasePI.PluginSettingsEventArgs With {.SettingAction = PluginSettingsEventArgs.enumSettingAction.Load, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(oSettingArgs)

        If oSettingArgs.SettingValue IsNot Nothing Then
            _Settings = clsPluginSettings.DeserializeFromXML(oSettingArgs.SettingValue)

            ' Cancel starts True, so without a PropertyGridSettings handler, or if it leaves
            ' Cancel set, nothing is saved.
            Dim oEventArgs As New System.ComponentModel.CancelEventArgs With {.Cancel = True}
            ' The settings object is passed as sender so the handler edits it in place before it
            ' is serialized.
            RaiseEvent PropertyGridSettings(_Settings, oEventArgs)
            If Not oEventArgs.Cancel Then

                ' The same args object is reused, switched from Load to Save, so the name
                ' "General" and the plugin reference carry over.
                oSettingArgs.SettingValue = _Settings.SerializeToXML
                oSettingArgs.SettingAction = PluginSettingsEventArgs.enumSettingAction.Save
                RaiseSettingAction(oSettingArgs)

            End If
        End If

    End Sub
End Class
