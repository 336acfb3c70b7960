' Stand-in for the host program's library IBSPI: only the members that the plug-in and the example host use.
Namespace IBSPI

    Public Enum enumFileLocation
        LocalFile
    End Enum

    Public Enum enumPreProcessorType
        OrigExport
    End Enum

    Public Interface IIBSPI
        ReadOnly Property FileDialogFilter As String
        ReadOnly Property FileLocation As enumFileLocation
    End Interface

    Public Interface IInterCompanyDataExchangePreProcessor
        Event GetExchangeRate As J2.J2EventArg.ReturnObjectEventHandler
        ReadOnly Property PreProcessorType As enumPreProcessorType
        Function PreProcess(ByVal oDataStream As StreamReader, ByVal oDataStream2 As StreamReader, ByVal SupplierCode As String) As Dictionary(Of String, XElement)
        Sub ExportTransaction(ByVal xmlExportData As XElement, ByVal Reference As String)
    End Interface

End Namespace
