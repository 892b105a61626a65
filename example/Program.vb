''' <summary>
''' A short example host: it does the host program's part for the plug-in and no more.
''' </summary>
Module Program
    ''' <summary>
    ''' Both handlers are wired before any property or method is used, because the plug-in fetches
    ''' its settings through SettingsAction and throws "Event 'SettingsAction' is not handled!" when
    ''' no handler is attached. Main returns 0 when a command ran, and 1 for an unknown or missing
    ''' command.
    ''' </summary>
    <STAThread> Function Main(Args As String()) As Integer
        Dim oPI As New PI
        AddHandler oPI.SettingsAction, AddressOf SettingsAction
        AddHandler oPI.PropertyGridSettings, AddressOf PropertyGridSettings
        ' With no arguments, FirstOrDefault gives Nothing, which matches no case and prints the
        ' usage.
        Select Case Args.FirstOrDefault
            Case "info"
                For Each Member In {"Name", "AboutDescription", "AboutAuthor", "AboutVersion", "AboutDate", "UID", "DLLFile", "Enabled", "SortOrder",
                        "MainMenuName", "ScaleSerial", "ScaleSerialInGroup", "NumberOfScalesInGroup", "GroupPriceDivisor", "GroupReceiptPrefix",
                        "GroupReceiptSerialLength", "GroupReceiptBarCodeLength"}
                    ' CallByName reads each property late-bound by its name, so a name in this
                    ' list is checked only when the program runs. The first of these reads also
                    ' makes the plug-in request its settings.
                    Console.WriteLine("{0}: {1}", Member, CallByName(oPI, Member, CallType.Get))
                Next
                Console.WriteLine("Logo: {0}", oPI.Logo.Size)
            Case "edit"
                oPI.EditSettings()
            Case "save"
                Console.WriteLine("SaveTransaction: {0}", oPI.SaveTransaction(ReadReceipt(Args(1))))
            Case Else
                Console.Error.WriteLine("Usage: Example.exe info | edit | save FILE")
                Return 1
        End Select
        Return 0
    End Function

    ''' <summary>Each setting is kept in a file of its name in the working folder.</summary>
    Sub SettingsAction(sender As Object, e As PluginSettingsEventArgs)
        Dim File = e.SettingName & ".xml"
        If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.RequestSetting Then
            ' A missing file answers "", which DeserializeFromXML turns into default settings. For
            ' example, the setting "General" is read from General.xml in the working folder.
            e.SettingValue = If(IO.File.Exists(File), IO.File.ReadAllText(File), "")
        Else
            ' SaveSetting is the only other action, and it overwrites the whole file with the
            ' plug-in's XML.
            IO.File.WriteAllText(File, e.SettingValue)
        End If
    End Sub

    Sub PropertyGridSettings(sender As Object, e As CancelEventArgs)
        Using Dialog As New Form With {.Text = "Settings", .Width = 500, .Height = 500}
            Dim OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Dim Cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            ' The grid edits sender in place, which is the plug-in's settings object, so the
            ' plug-in sees the changes without any copy back.
            Dialog.Controls.AddRange({New PropertyGrid With {.SelectedObject = sender, .Dock = DockStyle.Fill}, OK, Cancel})
            Dialog.AcceptButton = OK
            Dialog.CancelButton = Cancel
            ' Closing the window or pressing Cancel or Escape gives a result other than OK, so
            ' e.Cancel is set and the plug-in does not save.
            e.Cancel = Dialog.ShowDialog <> DialogResult.OK
        End Using
    End Sub

    ''' <summary>A receipt file: "ScaleSerial ReceiptNo", then a line an item: "RowNo Type Code Qty Amount".</summary>
    Function ReadReceipt(File As String) As Transaction2
        ' Blank lines, and runs of spaces, are dropped, so Lines(0) is the first non-blank line.
        Dim Lines = IO.File.ReadAllLines(File).Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).Where(Function(f) f.Any).ToList
        ReadReceipt = New Transaction2
        ' The transaction date is the time the file is read, because the file has no date of its
        ' own.
        ReadReceipt.TransactionHeader.THDate = Now
        ' With "7 R00012345678" as the first line, ScaleSerial becomes the Byte 7 and ReceiptNo
        ' becomes "R00012345678".
        ReadReceipt.ScaleReceiptData.ScaleSerial = Lines(0)(0)
        ReadReceipt.ScaleReceiptData.ReceiptNo = Lines(0)(1)
        For Each F In Lines.Skip(1)
            ' For the line "1 S 123 0.5 2.5", this gives RowNo 1, type 'S', code "123", Qty 0.5
            ' and TotValueTI 2.5. Val always reads a dot as the decimal point, whatever the
            ' culture, and it gives 0 for text that is not a number.
            ReadReceipt.TransactionLines.Add(New TransactionLine With {.RowNo = F(0), .ItemObject = New Item With {.ItmType = F(1), .ItmCode = F(2)}, .Qty = Val(F(3)), .TotValueTI = Val(F(4))})
        Next
    End Function
End Module
