Imports J2BasePI
Imports SV_Beauty_PP_PI

''' <summary>
''' An example host: plays the part of the accounting program that loads the plug-in, answers its
''' events and runs its jobs. Usage: info | settings | import FILE SUPPLIER [RATE]
''' </summary>
Module Program
    ''' <summary>
    ''' Set only from the fourth argument of the import command. Left as Nothing, it makes
    ''' GetExchangeRate cancel, so the plug-in gets no rate.
    ''' </summary>
    Private Rate As String

    ''' <summary>
    ''' Returns the exit code: 0 on success, 1 when the import throws and 2 for an unknown command.
    ''' The handlers are attached before any command runs, because the plug-in raises its events
    ''' during the calls below.
    ''' </summary>
    Function Main(ByVal Args() As String) As Integer
        Dim oPI As New PI
        AddHandler oPI.SettingsAction, AddressOf SettingsAction
        AddHandler oPI.PropertyGridSettings, AddressOf PropertyGridSettings
        AddHandler oPI.GetExchangeRate, AddressOf GetExchangeRate
        AddHandler oPI.LogMessage, Sub(sender, Message) Console.WriteLine(Message)

        ' With no arguments the selector is "", which falls to the usage case.
        Select Case If(Args.Length > 0, Args(0), "")
            Case "info"
                For Each PropertyName In {"Name", "AboutDescription", "AboutAuthor", "AboutCopyright", "AboutVersion", "AboutDate", "UID", "DLLFile",
                                          "ToolTipText", "FileDialogFilter", "FileLocation", "PreProcessorType", "SortOrder", "Enabled"}
                    ' CallByName reads each property late-bound by its name, so a name that PI
                    ' lacks throws only at run time.
                    Console.WriteLine("{0}: {1}", PropertyName, CallByName(oPI, PropertyName, CallType.Get))
                Next
                Console.WriteLine("Logo: {0}", oPI.Logo.Size)
            Case "settings"
                ' Single throws unless exactly one menu item is titled "Settings". The click
                ' raises SettingsAction and PropertyGridSettings, which the handlers below answer.
                oPI.ContextMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = "Settings").PerformClick()
            Case "import"
                Try
                    ' Rate must be set before PreProcess, because the plug-in asks for it through
                    ' GetExchangeRate during that call.
                    If Args.Length > 3 Then Rate = Args(3)
                    Using oReader As New StreamReader(Args(1))
                        ' Each value of the returned dictionary is printed as its XML text; the
                        ' second stream is not used here.
                        For Each xmlEntry In DirectCast(oPI, IBSPI.IInterCompanyDataExchangePreProcessor).PreProcess(oReader, Nothing, Args(2)).Values
                            Console.WriteLine(xmlEntry)
                        Next
                    End Using
                Catch ex As Exception
                    ' Any failure lands here and gives exit code 1: a missing file, too few
                    ' arguments (Args(1) or Args(2) out of range) or a fault raised by the
                    ' plug-in.
                    Console.Error.WriteLine(ex.Message)
                    Return 1
                End Try
            Case Else
                Console.Error.WriteLine("Usage: info | settings | import FILE SUPPLIER [RATE]")
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>Keeps each setting as a file in the current folder; one never saved loads as "".</summary>
    Private Sub SettingsAction(ByVal sender As Object, ByVal e As PluginSettingsEventArgs)
        ' The setting name becomes the file name, e.g. "General" is kept in General.xml.
        Dim FileName = e.SettingName & ".xml"
        If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.Load Then
            ' A missing file gives "", which clsPluginSettings.DeserializeFromXML turns into the
            ' defaults.
            e.SettingValue = If(File.Exists(FileName), File.ReadAllText(FileName), "")
        Else
            File.WriteAllText(FileName, e.SettingValue)
        End If
    End Sub

    ''' <summary>Shows the settings object in a PropertyGrid; only OK lets the plug-in save it.</summary>
    Private Sub PropertyGridSettings(ByVal sender As Object, ByVal e As CancelEventArgs)
        Using oForm As New Form With {.Text = "Settings", .Width = 420, .Height = 360}
            Dim oOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Dim oCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            ' The grid edits the plug-in's settings object in place. It comes first in the
            ' collection, so docking lays out the two bottom buttons first and the grid fills what
            ' they leave.
            oForm.Controls.AddRange({New PropertyGrid With {.SelectedObject = sender, .Dock = DockStyle.Fill}, oOK, oCancel})
            oForm.AcceptButton = oOK
            oForm.CancelButton = oCancel
            ' Any close other than OK (Cancel, Esc through CancelButton, or the window's close
            ' box) sets Cancel.
            e.Cancel = oForm.ShowDialog() <> DialogResult.OK
        End Using
    End Sub

    Private Sub GetExchangeRate(ByVal sender As Object, ByVal e As J2.J2EventArg.ReturnObjectEventArgs)
        ' The invariant culture makes "1.25" parse the same on every machine. Malformed text
        ' throws from this handler.
        If Rate Is Nothing Then e.Cancel = True Else e.ReturnObject = Decimal.Parse(Rate, Globalization.CultureInfo.InvariantCulture)
    End Sub
End Module
