Imports J2BasePI
Imports SV_Beauty_PP_PI

''' <summary>Plays the host: answers the plug-in's settings, exchange rate and PropertyGrid events.</summary>
Public Class PITests
    ''' <summary>
    ''' The expected codes, barcodes, quantities and totals in these tests all come from this
    ''' sheet's rows.
    ''' </summary>
    Private Shared ReadOnly SampleSheet As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "stock.xlsx")

    Private ReadOnly oPI As New PI
    ''' <summary>
    ''' The same PI object, seen through the interface whose PreProcess the host calls.
    ''' </summary>
    Private ReadOnly oPreProcessor As IBSPI.IInterCompanyDataExchangePreProcessor = oPI
    Private Settings As New clsPluginSettings With {.SourceCurrency = "EUR", .LocationCode = "MAIN", .NominalCOGSDefault = "5000",
                                                    .NominalIncomeDefault = "4000", .NominalAssetDefault = "1001", .NominalWIPDefault = "1002"}
    ''' <summary>
    ''' Serialized once per instance, so a test that changes Settings must serialize again before
    ''' PreProcess, as AppliesTheRowRules does.
    ''' </summary>
    Private SettingValue As String = Settings.SerializeToXML
    ''' <summary>
    ''' Collects every value the plug-in asks to save, in order.
    ''' </summary>
    Private ReadOnly Saved As New List(Of String)
    ''' <summary>
    ''' A Decimal, so the header's exchange rate is expected as "1.25".
    ''' </summary>
    Private ExchangeRate As Object = 1.25D
    ''' <summary>
    ''' Records what the plug-in asked a rate for; expected to be the SourceCurrency setting.
    ''' </summary>
    Private AskedCurrency As Object

    Public Sub New()
        AddHandler oPI.SettingsAction, Sub(sender, e)
                                           ' A failed assert here throws inside the plug-in's
                                           ' event raise.
                                           Assert.Equal("General", e.SettingName)
                                           ' Load hands back whatever SettingValue holds at that
                                           ' moment, so a test can set it to "" or Nothing before
                                           ' the call.
                                           If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.Load Then e.SettingValue = SettingValue Else Saved.Add(e.SettingValue)
                                       End Sub
        AddHandler oPI.GetExchangeRate, Sub(sender, e)
                                            AskedCurrency = e.RequestObject
                                            If ExchangeRate Is Nothing Then e.Cancel = True Else e.ReturnObject = ExchangeRate
                                        End Sub
    End Sub

    ''' <summary>
    ''' The reader is disposed when PreProcess returns, so the plug-in must finish reading within
    ''' the call. SUP01 is expected back as THCSCode.
    ''' </summary>
    Private Function PreProcess(Optional ByVal FileName As String = Nothing) As Dictionary(Of String, XElement)
        Using oReader As New StreamReader(If(FileName, SampleSheet))
            Return oPreProcessor.PreProcess(oReader, Nothing, "SUP01")
        End Using
    End Function

    <Fact>
    Public Sub PreProcess_TurnsTheSheetIntoBarcodeStockAndInvoiceXml()
        Dim xmlData = PreProcess()

        ' Exactly these three keys, in this order.
        Assert.Equal({"StockBC", "Stocks", "Transaction2"}, xmlData.Keys)
        Assert.Equal("EUR", AskedCurrency)
        Assert.Equal({"5012345678900", "5012345678917"}, xmlData("StockBC").Elements("Row").Select(Function(r) r.Element("SBCCode").Value))
        Dim oStock = xmlData("Stocks").Elements("Row").First
        Assert.Equal({"ST001", "Rose Hand Cream 50ml", "12.5", "VF", "5000", "4000", "1001", "1002"}, oStock.Elements.Select(Function(x) x.Value))
        Dim xmlTransaction = xmlData("Transaction2")
        Assert.Equal("P", xmlTransaction.Element("Ledger").Value)
        Dim oHeader = xmlTransaction.Element("TransactionHeader")
        Assert.Equal({"THTranCode", "THDate", "THExtRef", "THCSCode", "THTotValueTIF", "THCurrency", "THExchRate"}, oHeader.Elements.Select(Function(x) x.Name.LocalName))
        ' THDate is today's date, year first; THExtRef is empty; THCurrency and THExchRate echo
        ' the settings and the rate handler.
        Assert.Equal({"PI", Date.Today.ToString("yyyy-MM-dd"), "", "SUP01", "115", "EUR", "1.25"}, oHeader.Elements.Select(Function(x) x.Value))
        Dim oLine = xmlTransaction.Element("TransactionLines").Elements("Item").First
        Assert.Equal("ST001", oLine.Attribute("OrigICDERefCode").Value)
        Assert.Equal({"0000", "<Update>", "MAIN", "10", "7.5"}, oLine.Elements.Select(Function(x) x.Value))
    End Sub

    <Fact>
    Public Sub PreProcess_AppliesTheRowRules()
        ' With an empty location, the line below 366 expects no Location element on any line.
        Settings.LocationCode = ""
        SettingValue = Settings.SerializeToXML
        Dim xmlData = PreProcess()

        ' The row without a barcode still has its stock row and invoice line.
        Assert.DoesNotContain("ST002", xmlData("StockBC").Elements("Row").Select(Function(r) r.Element("SBCStkCode").Value))
        Assert.Equal({"ST001", "ST002", "ST003"}, xmlData("Stocks").Elements("Row").Select(Function(r) r.Element("StkCode").Value))
        ' The long description is cut to its first 40 characters.
        Assert.Equal("Lavender Body Lotion with Shea Butter an", xmlData("Stocks").Elements("Row")(1).Element("StkDesc").Value)
        Dim oLines = xmlData("Transaction2").Element("TransactionLines").Elements("Item").ToList
        ' Row numbers are four digits, zero-padded and counted from 0, one for each row kept.
        Assert.Equal({"0000", "0001", "0002"}, oLines.Select(Function(l) l.Element("RowNo").Value))
        Assert.Equal("6", oLines(2).Element("Qty").Value)
        Assert.All(oLines, Sub(l) Assert.Null(l.Element("Location")))
    End Sub

    <Fact>
    Public Sub PreProcess_RaisesItsErrors()
        ' A null stream fails with a plain Exception before any setting is loaded.
        Assert.Equal("DataStream is empty!", Assert.Throws(Of Exception)(Function() oPreProcessor.PreProcess(Nothing, Nothing, "SUP01")).Message)
        Using oReader As New StreamReader(New MemoryStream)
            ' An empty stream and a plain temp file, which is not a workbook, both give
            ' NotImplementedException.
            Assert.Throws(Of NotImplementedException)(Function() oPreProcessor.PreProcess(oReader, Nothing, "SUP01"))
        End Using
        Dim TextFile = Path.GetTempFileName
        Assert.Throws(Of NotImplementedException)(Function() PreProcess(TextFile))
        File.Delete(TextFile)

        ' With the settings still valid, a cancelled rate request fails. Once the settings are
        ' also gone, the settings error wins, so the settings are read before the rate is asked
        ' for.
        ExchangeRate = Nothing
        Assert.Equal("Did not get Exchange Rate for 'EUR'", Assert.Throws(Of Exception)(Function() PreProcess()).Message)
        SettingValue = Nothing
        Assert.Equal("Could not get Settigns for this Plugin!", Assert.Throws(Of Exception)(Function() PreProcess()).Message)
        Using oReader As New StreamReader(SampleSheet)
            ' A fresh PI has no SettingsAction handler, which is an error of its own.
            Assert.Equal("Event 'SettingsAction' is not handled!", Assert.Throws(Of Exception)(Function() DirectCast(New PI, IBSPI.IInterCompanyDataExchangePreProcessor).PreProcess(oReader, Nothing, "SUP01")).Message)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsMenu_SavesTheEditedSettingsOnlyWhenConfirmed()
        Dim Confirm As Boolean = False
        ' "" stands for a setting never saved, so the plug-in starts from the defaults.
        SettingValue = "" ' never saved
        AddHandler oPI.PropertyGridSettings, Sub(sender, e)
                                                 ' The sender is the settings object that the plug-in
                                                 ' will save. The handler edits it, then cancels
                                                 ' unless Confirm.
                                                 DirectCast(sender, clsPluginSettings).LocationCode = "SHOP"
                                                 e.Cancel = Not Confirm
                                             End Sub
        Dim oItem = oPI.ContextMenuStrip.Items.Cast(Of System.Windows.Forms.ToolStripItem).Single(Function(i) i.Text = "Settings")

        oItem.PerformClick()
        Assert.Empty(Saved)
        Confirm = True
        oItem.PerformClick()
        ' Single proves exactly one save across both clicks: the cancelled click saved nothing.
        Assert.Equal("SHOP", clsPluginSettings.DeserializeFromXML(Saved.Single).LocationCode)
    End Sub

    <Fact>
    Public Sub Plugin_ShowsItselfToTheHost()
        Assert.Equal("CYVELIA Beauty Inter-Company Data Exchange Pre-Processor", oPI.Name)
        Assert.EndsWith("SVBeautyPPPI.dll", oPI.DLLFile)
        Assert.Equal(GetType(PI).Assembly.GetName.Version, oPI.AboutVersion)
        ' AboutDate is the DLL file's last write time, and DLLFile is the assembly's path.
        Assert.Equal(File.GetLastWriteTime(oPI.DLLFile), oPI.AboutDate)
        Assert.Equal(New Drawing.Size(32, 32), oPI.Logo.Size)
    End Sub
End Class
