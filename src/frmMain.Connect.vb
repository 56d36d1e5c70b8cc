' Connects to and disconnects from a USB instrument, shows what it reports and reads its settings
' into the form. The connect path runs from the USB connect menu click through InitInstrument,
' which fills the gstr* globals that are then copied into the text boxes. On suitable firmware it
' fetches two files, cuts version fields out of each with GetVersion_Instr into Font_Array or
' Layout_Array, and then calls FontView_Enter or LayoutView_Enter directly, so each array must be
' filled before its tree is rebuilt. USBConnect, gblnInit, InstrPlus and the backup strings are
' shared by all handlers, and disconnect clears everything except the backups.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the font tree from Font_Array: element 4 becomes the root, and elements 1, 2, 3, 5
    ''' and 6 become labelled children under it, which is why Case 4 adds nothing.
    ''' </summary>
    Private Sub FontView_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles FontView.Enter
        Dim Ix As Short
        Dim OutputText As String 'updated 22.05.07

        ' With Option Strict Off, ContainsFocus is resolved on the sender at run time, so the tree
        ' is rebuilt only when the control does not already hold focus.
        If eventSender.ContainsFocus = False Then
            K_Count = 0
            FontView.Nodes.Clear()
            OutputText = Trim(Font_Array(4))
            FontView.Nodes.Add("N1", OutputText)
            ' K_Count numbers the nodes in order, and Name receives it as text; the root, being
            ' the only top-level node, is Nodes(Count - 1) here.
            FontView.Nodes(FontView.Nodes.Count - 1).Name = K_Count
            FontView.ShowLines = True
            FontView.ShowPlusMinus = True
            ' Selecting the root makes every SelectedNode.Nodes.Add in the loop attach its child
            ' under the root.
            FontView.SelectedNode = FontView.Nodes(FontView.Nodes.Count - 1)
            K_Count = K_Count + 1
            ' Because + binds tighter than &, the key for Ix = 1 is "NC2"; with Font_Array(2) =
            ' "X" the second child reads "File Type: X".
            For Ix = 1 To No_File_Properties
                OutputText = Trim(Font_Array(Ix))
                Select Case Ix
                    Case 1
                        FontView.SelectedNode.Nodes.Add("NC" & Ix + 1, "File Vers: " & OutputText)
                        FontView.Nodes(FontView.Nodes.Count - 1).Name = K_Count
                    Case 2
                        FontView.SelectedNode.Nodes.Add("NC" & Ix + 1, "File Type: " & OutputText)
                        FontView.Nodes(FontView.Nodes.Count - 1).Name = K_Count
                    Case 3
                        FontView.SelectedNode.Nodes.Add("NC" & Ix + 1, "Release: " & OutputText)
                        FontView.Nodes(FontView.Nodes.Count - 1).Name = K_Count
                    Case 4
                    Case 5
                        FontView.SelectedNode.Nodes.Add("NC" & Ix + 1, "Variant: " & OutputText)
                        FontView.Nodes(FontView.Nodes.Count - 1).Name = K_Count
                    Case 6
                        FontView.SelectedNode.Nodes.Add("NC" & Ix + 1, "Manufact.: " & OutputText)
                        FontView.Nodes(FontView.Nodes.Count - 1).Name = K_Count
                End Select
                K_Count = K_Count + 1
            Next Ix
            ' The last top-level node is still the root, so this reselects it before Expand shows
            ' the children.
            FontView.SelectedNode = FontView.Nodes(FontView.Nodes.Count - 1)
            FontView.Refresh()
            FontView.Nodes(0).Expand()
        End If
    End Sub


    ''' <summary>
    ''' Resets the known-item counters, the backups and the language table before any connection
    ''' exists.
    ''' </summary>
    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim Ix As Short

        On Error GoTo error_handler
        gblnInit = False
        NumLanguages = 0 'set no languages known
        NumManufacturers = 0 'set no Manufacturers known
        NumTypes = 0 'set no Types known
        NumPaths = 0 'set no Paths known

        NumFirmwares = 0 'set no Firmwares known
        NumFirmwarePaths = 0 'set no Firmware Paths known

        ' ChDir sets the directory on its own drive and ChDrive then makes that drive current, so
        ' relative paths resolve to the application folder only after both calls.
        ChDir((My.Application.Info.DirectoryPath))
        ChDrive((My.Application.Info.DirectoryPath))
        Fileversion = 1.0! 'set file version

        ' The backups stay empty until a connect finds a non-empty serial number to copy.
        backupstrFWversion = ""
        backupstrSerNo = ""
        backupstrProdName = ""
        backupstrProdType = ""

        'Assign Language ID's

        For Ix = 1 To 30
            ' Each slot's intIndex equals its array position, which is the number the connect code
            ' compares with the value that USBGetLanguage reports.
            LanguageSelection(Ix).intIndex = Ix
        Next Ix

        ' Connect selects the combo item through FindString on these names, so each one must match
        ' the start of a combo item's text.
        LanguageSelection(29).strLanguage = "Albanian"
        LanguageSelection(27).strLanguage = "Bulgarian"
        LanguageSelection(13).strLanguage = "Chinese Simplified"
        LanguageSelection(14).strLanguage = "Chinese Traditional"
        LanguageSelection(24).strLanguage = "Croatian"
        LanguageSelection(19).strLanguage = "Czech"
        LanguageSelection(7).strLanguage = "Danish"
        LanguageSelection(5).strLanguage = "Dutch"
        LanguageSelection(1).strLanguage = "English"
        LanguageSelection(11).strLanguage = "Finnish"
        LanguageSelection(3).strLanguage = "French"
        LanguageSelection(2).strLanguage = "German"
        LanguageSelection(22).strLanguage = "Greek"
        LanguageSelection(20).strLanguage = "Hungarian"
        LanguageSelection(6).strLanguage = "Italian"
        LanguageSelection(12).strLanguage = "Japanese"
        LanguageSelection(16).strLanguage = "Korean"
        LanguageSelection(25).strLanguage = "Latvian"
        LanguageSelection(9).strLanguage = "Norwegian"
        LanguageSelection(17).strLanguage = "Polish"
        LanguageSelection(10).strLanguage = "Portuguese"
        LanguageSelection(21).strLanguage = "Romanian"
        LanguageSelection(15).strLanguage = "Russian"
        LanguageSelection(23).strLanguage = "Serbian"
        LanguageSelection(28).strLanguage = "Slovak"
        LanguageSelection(18).strLanguage = "Slovenian"
        LanguageSelection(4).strLanguage = "Spanish"
        LanguageSelection(8).strLanguage = "Swedish"
        LanguageSelection(26).strLanguage = "Turkish"
        ' 0 means not connected, and manual recovery refuses to open in that state; a successful
        ' connect sets -1.
        USBConnect = 0
        Exit Sub
' Any error raised during loading lands here and is passed on as code 3.
error_handler:
        Trap_err_Handler("")
        Errorhandler(3, "")

    End Sub

    Private Sub Update_RefTol()

    End Sub

    Private Sub Form_Terminate_Renamed()

        'Close down so kill file "E_Record.txt" if it is on disk
        Dim FF As String
        ' Resume Next lets Kill fail quietly when the file is absent and keeps a failing CloseUSB
        ' from stopping the deletion.
        On Error Resume Next
        ' The USB link is closed only if an initialisation took place.
        If gblnInit = True Then Call CloseUSB()
        FF = My.Application.Info.DirectoryPath & "\E_RECORD.TXT"
        Kill(FF)
    End Sub


    ''' <summary>
    ''' Same rebuild as FontView_Enter but from Layout_Array, with the same skip of element 4 in the
    ''' loop.
    ''' </summary>
    Private Sub LayoutView_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles LayoutView.Enter
        Dim Ix As Short
        Dim OutputText As String 'updated 22.05.07

        If eventSender.ContainsFocus = False Then

            K_Count = 0
            LayoutView.Nodes.Clear()
            OutputText = Trim(Layout_Array(4))
            ' FontNodX keeps the root node that Nodes.Add returns.
            FontNodX = LayoutView.Nodes.Add("N1", OutputText)
            LayoutView.Nodes(LayoutView.Nodes.Count - 1).Name = K_Count
            LayoutView.ShowLines = True
            LayoutView.ShowPlusMinus = True
            LayoutView.SelectedNode = LayoutView.Nodes(LayoutView.Nodes.Count - 1)
            K_Count = K_Count + 1
            For Ix = 1 To No_File_Properties
                OutputText = Trim(Layout_Array(Ix))
                Select Case Ix
                    Case 1
                        LayoutView.SelectedNode.Nodes.Add("NC" & Ix + 1, "File Vers: " & OutputText)
                        LayoutView.Nodes(LayoutView.Nodes.Count - 1).Name = K_Count
                    Case 2
                        LayoutView.SelectedNode.Nodes.Add("NC" & Ix + 1, "File Type: " & OutputText)
                        LayoutView.Nodes(LayoutView.Nodes.Count - 1).Name = K_Count
                    Case 3
                        LayoutView.SelectedNode.Nodes.Add("NC" & Ix + 1, "Release: " & OutputText)
                        LayoutView.Nodes(LayoutView.Nodes.Count - 1).Name = K_Count
                    Case 4
                    Case 5
                        LayoutView.SelectedNode.Nodes.Add("NC" & Ix + 1, "Variant: " & OutputText)
                        LayoutView.Nodes(LayoutView.Nodes.Count - 1).Name = K_Count
                    Case 6
                        LayoutView.SelectedNode.Nodes.Add("NC" & Ix + 1, "Manufact.: " & OutputText)
                        LayoutView.Nodes(LayoutView.Nodes.Count - 1).Name = K_Count
                End Select
                K_Count = K_Count + 1
            Next Ix
            LayoutView.SelectedNode = LayoutView.Nodes(LayoutView.Nodes.Count - 1)
            LayoutView.Refresh()
            LayoutView.Nodes(0).Expand()

        End If

    End Sub

    ''' <summary>
    ''' Opens the recovery dialog only while USBConnect is non-zero; otherwise it reports code 21.
    ''' Index is not read.
    ''' </summary>
    Private Sub mnuManualRecovery_Click(ByRef Index As Short)
        If USBConnect = 0 Then
            Errorhandler(21, "") 'use default text
        Else
            frmManualRecovery.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' The menu item belongs to a control array, so the wrapper passes index 0.
    ''' </summary>
    Private Sub _mnuManualRecovery_0_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _mnuManualRecovery_0.Click
        Call mnuManualRecovery_Click(0)
    End Sub

    Private Sub _mnuReleaseInstrument_0_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _mnuReleaseInstrument_0.Click
        Call mnuReleaseInstrument_Click(0)
    End Sub

    ''' <summary>
    ''' Offers a licence code only while the instrument's released flag is 0 or less; otherwise it
    ''' reports code 42 with the serial number.
    ''' </summary>
    Private Sub mnuReleaseInstrument_Click(ByRef Index As Short)

        Dim mblnRelease As Integer
        Dim i As Object
        mblnRelease = 0 ' initialize

        ' The flag comes back through the ByRef argument, not through the return value stored in
        ' i.
        i = USBGetReleasedFlag(mblnRelease)
        If mblnRelease <= 0 Then 'there is no change of getting a license by a "key" for a released instrument

            ' UCase on both sides makes the type check case-insensitive.
            If UCase(txtProductType.Text) = UCase("Variant") Then 'note: installing a code from a 3-Light instr. on a Plus version IS possible.
                ' The binary comparison is case-sensitive, so only an upper-case P counts; an
                ' empty firmware string gives an empty Mid and skips the block.
                If StrComp(Mid(gstrFWversion, 1, 1), "P", CompareMethod.Binary) = 0 Then 'has a Firmware version at all (Plus)
                    IsPlus = 1 'enable license for P inst
                    Call Errorhandler(39, txtSerialNo.Text)
                    Call frmCodeKey.ShowDialog()
                    ' mnuUSBConnect_Click sets KeyInvalid to 1 on each call, so this exits unless
                    ' something clears it while the dialog is open.
                    If KeyInvalid = 1 Then Exit Sub
                    ' CodeResult is handed to the instrument, and the released flag is then read
                    ' again.
                    i = USBCompareCode(CodeResult)
                    i = USBGetReleasedFlag(mblnRelease)
                End If
            End If
        Else
            Call Errorhandler(42, txtSerialNo.Text)
        End If

    End Sub

    ''' <summary>
    ''' Index 0 connects and Index 1 disconnects. Both paths leave the form's fields and the globals
    ''' matching the instrument, or empty.
    ''' </summary>
    Private Sub mnuUSBConnect_Click(ByRef Index As Short)
        Dim DescriptString As String
        Dim ProdId As String
        Dim Ix As Short
        Dim FoundIndex As Integer
        Dim LDev_nam_array(12) As Byte
        Dim LBuf_ram_array(16) As Byte
        On Error GoTo error_handler
        ' KeyInvalid and IsPlus are reset on every click. InstrPlus here comes from whatever
        ' firmware string is already known, before any new connection.
        KeyInvalid = 1
        IsPlus = 0 ' no flag set for code
        If StrComp(Mid(gstrFWversion, 1, 1), "P", CompareMethod.Binary) = 0 Then InstrPlus = 1

        Select Case Index 'switch according Connect to Disconnect chosen
            Case 0 ' Connection
                ProdId = "INSTRUMENT CONNECT"
                DescriptString = "Connect USB Cable and Switch On Instrument " & vbCrLf & "Press ENTER or Click OK when USB ICON appears on Display"
                ' Anything but OK skips the whole connect.
                Ix = MsgBox(DescriptString, MsgBoxStyle.OkCancel + MsgBoxStyle.Information, ProdId)
                ' Anything other than OK skips the whole connect, including the default settings
                ' load.
                If Ix = MsgBoxResult.Ok Then
                    Application.DoEvents()
                    ' The current identity is saved only while a serial number is known, so that a
                    ' later connection reporting a blank serial can be restored from it.
                    If Len(gstrSerNo) > 0 Then
                        backupstrFWversion = gstrFWversion
                        backupstrProdName = gstrProdName
                        backupstrProdType = gstrProdType
                        backupstrSerNo = gstrSerNo
                    End If
                    ' A result above zero counts as opened, and the text boxes are then filled
                    ' from the globals.
                    If InitInstrument() > 0 Then 'Open connection to instrument
                        USBConnect = -1
                        txtFirmwareVer.Text = gstrFWversion
                        txtProductName.Text = gstrProdName
                        txtProductType.Text = gstrProdType
                        txtSerialNo.Text = gstrSerNo
                        If StrComp(Mid(gstrFWversion, 1, 1), "P", CompareMethod.Binary) = 0 Then InstrPlus = 1

                        ' newly inserted at 15.2.08 to cope with Sprinter50 with memory problems
                        Application.DoEvents()
                        ' A blank trimmed serial with a stored backup makes the code write the
                        ' backed-up name, type and serial to the instrument and save them. The
                        ' text boxes above still show the blank values.
                        If Len(Trim(gstrSerNo)) = 0 Then ' is Sprinter 50??
                            If Len(Trim(backupstrSerNo)) > 0 Then
                                gstrProdName = backupstrProdName
                                gstrProdType = backupstrProdType
                                gstrSerNo = backupstrSerNo
                                ' Each field is 12 bytes for the name, 8 for the type and 8 for
                                ' the serial; a shorter string is padded with zero bytes.
                                For Ix = 1 To 12 ' with Product Name
                                    ' Example: the name "AB" gives bytes 65, 66 and then ten
                                    ' zeros; a name longer than 12 characters is cut to its first
                                    ' 12.
                                    LBuf_ram_array(Ix - 1) = CByte(Asc(Mid(gstrProdName & StrDup(12, Chr(0)), Ix, 1)))
                                Next Ix
                                USBSetProductName(LBuf_ram_array(0))
                                For Ix = 1 To 8 ' with ProductType
                                    ' Only bytes 0 to 7 are overwritten, so bytes 8 to 11 still
                                    ' hold the tail of the name.
                                    LBuf_ram_array(Ix - 1) = CByte(Asc(Mid(gstrProdType & StrDup(8, Chr(0)), Ix, 1)))
                                Next Ix
                                USBSetProductType(LBuf_ram_array(0))

                                For Ix = 1 To 8 ' with Serial Number
                                    LBuf_ram_array(Ix - 1) = CByte(Asc(Mid(gstrSerNo & StrDup(8, Chr(0)), Ix, 1)))
                                Next Ix
                                USBSetSerialNo(LBuf_ram_array(0))

                                USBSaveSettings()
                            End If
                        End If


                        Application.DoEvents()

                        'Get the Unit usage from the Instrument
                        USBGetUnit(UnitVal)
                        ' UnitVal indexes the option control array directly, so it must fall
                        ' within that array's bounds.
                        optUnit(UnitVal).Checked = True

                        'Get the Rounding to use in Measure Screen
                        USBGetRounding(Rounding)
                        ' Values 4 and 5 map to combo index 1, and every other value maps to index
                        ' 0.
                        If Rounding = 4 Or Rounding = 5 Then
                            cboRounding.SelectedIndex = 1
                        Else
                            cboRounding.SelectedIndex = 0
                        End If

                        'Check for multi language access
                        If (InstrPlus = 1 And StrComp(txtFirmwareVer.Text, "P02.05.03", CompareMethod.Binary) >= 0) And ((gstrProdName = "Sprinter50") Or (gstrProdName = "Sprinter150") Or (gstrProdName = "Sprinter250")) Then

                            'Get the Average No from the Instrument
                            USBGetAverageNr(AverageNr)
                            txtAverageNo.Text = CStr(AverageNr)

                            'Get the Inverse Staff from the Instrument
                            USBGetInverseStaff(StaffPos)
                            ' 0 maps to index 0, 2 maps to index 2, and any other value maps to
                            ' index 1.
                            If StaffPos = 2 Then
                                cboStaffPosition.SelectedIndex = 2
                            ElseIf StaffPos = 0 Then
                                cboStaffPosition.SelectedIndex = 0
                            Else
                                cboStaffPosition.SelectedIndex = 1
                            End If


                            'Get the Language Setting from the Instrument
                            USBGetLanguage(LanguageSelect)

                            'Set Language
                            For Ix = 0 To cboLanguageSelect.Items.Count
                                ' Example: a reported 3 matches slot 3, "French", and FindString
                                ' returns that item's position. Setting Ix past the upper bound
                                ' ends the loop after the first match.
                                If LanguageSelection(Ix).intIndex = LanguageSelect Then
                                    FoundIndex = cboLanguageSelect.FindString(LanguageSelection(Ix).strLanguage)
                                    cboLanguageSelect.Select(FoundIndex, 1)
                                    cboLanguageSelect.SelectedIndex = FoundIndex
                                    Ix = cboLanguageSelect.Items.Count + 1
                                End If
                            Next Ix

                            'Get the Contrast Setting from the Instrument
                            USBGetContrast(ContrastSelect)

                            'Set Contrast
                            For Ix = 0 To cboContrast.Items.Count - 1
                                ' CInt raises an error on item text that is not numeric, which
                                ' sends control to error_handler; the first equal item is
                                ' selected.
                                If CInt(VB6.GetItemString(cboContrast, Ix)) = ContrastSelect Then
                                    cboContrast.SelectedIndex = Ix
                                    Ix = cboContrast.Items.Count + 1
                                End If
                            Next Ix

                            fraMultiLanguage.Visible = True
                            fraMultiLanguage.Enabled = True

                            ' For every name in the list except the first, the export frame is
                            ' shown, the frame height is converted from twips to pixels and the
                            ' title changes.
                            If (gstrProdName <> "Sprinter50") Then
                                fraDataExport.Visible = True
                                fraMultiLanguage.Height = VB6.TwipsToPixelsY(6975)
                                Me.Text = "Sprinter Data Loader R1.10"
                            Else
                                fraDataExport.Visible = False
                                Me.Text = "Sprinter50 Configurer R1.10"
                            End If
                            Application.DoEvents()


                        Else
                            ' Older firmware or other products still see the frame, but it is
                            ' disabled, and code 49 is reported.
                            fraMultiLanguage.Visible = True
                            fraMultiLanguage.Enabled = False
                            Call Errorhandler(49, "")

                        End If

                        Dim FileSize As Integer
                        'retrieve font- and layout version
                        If StrComp(txtFirmwareVer.Text, "04.05.01") >= 0 And Not StrComp(txtFirmwareVer.Text, "01.01.01") = 0 And Not StrComp(txtFirmwareVer.Text, "10.10.10") = 0 Then 'if the flash info is invalid, name is '?' and vers is "10.10.10" when the sprinter starts
                            FontFile = "FONTPAGE.TXT"
                            For Ix = 1 To 12
                                ' The file name is exactly 12 characters, so each Mid returns one
                                ' character; with a shorter name Mid would return "", and Asc
                                ' raises an error on an empty string.
                                LDev_nam_array(Ix - 1) = CByte(Asc(Mid(FontFile, Ix, 1)))
                            Next Ix
                            FileSize = USBGetFileSize(LDev_nam_array(0))
                            ' Files of 10 bytes or fewer are ignored. ReDim(FileSize) gives
                            ' indices 0 to FileSize, which GetVersion_Instr reads up to.
                            If FileSize > 10 Then
                                ' get space for file
                                ReDim FontData(FileSize)
                                ' The whole file is fetched, its version fields are cut into
                                ' Font_Array, and FontView_Enter is then called with the tree
                                ' itself as sender.
                                USBGetFile(LDev_nam_array(0), FontData(0), FileSize)

                                'And get version data from it
                                GetVersion_Instr(FontData, FileSize, Font_Array)

                                'Load Font Data to Screen
                                FontView_Enter(FontView, New System.EventArgs())
                                ' DoEvents lets the form repaint before the layout file is
                                ' fetched.
                                Application.DoEvents()
                            End If

                            LayoutFile = "LAYOUTSS.TXT"
                            For Ix = 1 To 12
                                LDev_nam_array(Ix - 1) = CByte(Asc(Mid(LayoutFile, Ix, 1)))
                            Next Ix
                            ' Same steps as for the font file, with LAYOUTSS.TXT and Layout_Array.
                            FileSize = USBGetFileSize(LDev_nam_array(0))
                            If FileSize > 10 Then
                                ReDim LayoutData(FileSize)
                                ' Load all of file
                                USBGetFile(LDev_nam_array(0), LayoutData(0), FileSize)

                                'Get version data from it
                                GetVersion_Instr(LayoutData, FileSize, Layout_Array)
                                'Load Layout Data to Screen
                                LayoutView_Enter(LayoutView, New System.EventArgs())
                            End If

                        End If
                    End If

                    ' This tests gblnInit rather than InitInstrument's result, and exits before
                    ' the default settings are read.
                    If gblnInit = False Then
                        MsgBox("USB Connection Failed!")
                        Exit Sub 'Failed to Connect
                    End If

                    'Assign a default .ini file
                    DescriptString = ""
                    ' Only two product names map to a settings key; every other name gives "Not
                    ' set".
                    If gstrProdName = "Sprinter100" Then
                        DescriptString = "SPRINTER 100"
                    ElseIf gstrProdName = "Sprinter200" Then
                        DescriptString = "SPRINTER 200"
                    Else
                        DescriptString = "Not set"
                    End If
                    'Assign User Files for Type
                    If gstrProdType <> "Standard" And gstrProdType <> "STANDARD" And DescriptString <> "Not set" Then
                        DescriptString = DescriptString & "M"
                    End If

                    ProdId = ""
                    ' The key is looked up under the section "SPRINTER", with ProdId passed in
                    ' empty.
                    Call ReadSettingData("SPRINTER", DescriptString, ProdId)
                    'end of default load.
                End If
            ' Disconnect closes USB only after an initialisation and clears the identity, the text
            ' boxes, both trees and the flags. The backup strings are kept for a later
            ' blank-serial connect.
            Case 1 'Disconnect
                'make the following assertion only if we have called InitInstrument already:
                If gblnInit = True Then
                    Call CloseUSB()
                End If
                gblnInit = False
                'Reset the INFO FLAG as globals
                gstrSerNo = ""
                gstrProdType = ""
                gstrProdName = ""
                gstrFWversion = ""
                txtFirmwareVer.Text = ""
                txtProductType.Text = ""
                txtProductName.Text = ""
                txtSerialNo.Text = ""
                'Reset the FONT and LAYOUT VIEW
                FontView.Nodes.Clear()
                LayoutView.Nodes.Clear()
                USBConnect = 0
                InstrPlus = 0

        End Select
        Exit Sub
' Errors from either path report code 4, and FontLoadHandle is closed after it is passed to
' Trap_err_Handler.
error_handler:
        Trap_err_Handler(CStr(FontLoadHandle))
        Call Errorhandler(4, "") 'use default text

        FileClose(FontLoadHandle)
    End Sub

    ''' <summary>
    ''' Scans back from Filesize - 4, for at most 100 steps, looking for a line feed (byte 10). It
    ''' then takes the text from three bytes past that byte to the end and cuts it into fields at
    ''' fixed offsets. Every call returns 1.
    ''' </summary>
    Private Function GetVersion_Instr(ByRef FileData() As Byte, ByRef Filesize As Integer, ByRef Descr_Array() As String) As Short
        Dim VersionString As String
        Dim Param_Array(6, 2) As Short
        Dim DataVal As Object
        Dim Read_Pos_Start As Object
        Dim Ix As Object
        'first set pointer to near end of file
        Read_Pos_Start = Filesize - 4
        File_Read_Pos = Read_Pos_Start
        ' The first loop pass reads this same byte again. Example: if the line feed is at p, the
        ' loop ends with File_Read_Pos = p - 1, so the text starts at p + 3.
        DataVal = FileData(File_Read_Pos)
        Ix = 0
        'search backwards in File to find version info
        Do While DataVal <> 10 And Ix < 100
            DataVal = FileData(File_Read_Pos)
            Ix = Ix + 1
            Read_Pos_Start = Read_Pos_Start - 1
            File_Read_Pos = Read_Pos_Start
        Loop
        VersionString = ""
        ' This runs up to Filesize inclusive. The callers size the buffer with ReDim (FileSize),
        ' which gives FileSize + 1 elements, so index Filesize is still inside the array.
        For Ix = File_Read_Pos + 4 To Filesize
            ' Chr maps each byte through the current code page.
            VersionString = VersionString & Chr(FileData(Ix))
        Next Ix
        'declare parameter spread listing
        Param_Array(1, 1) = 10
        ' Each row holds a 1-based Mid start and a length: field 1 is characters 10 to 14, field 4
        ' is 29 to 48, and field 6 is 52 to 66. A start beyond the end of the text yields "".
        Param_Array(1, 2) = 5
        Param_Array(2, 1) = 15
        Param_Array(2, 2) = 6
        Param_Array(3, 1) = 21
        Param_Array(3, 2) = 8
        Param_Array(4, 1) = 29
        Param_Array(4, 2) = 20
        Param_Array(5, 1) = 49
        Param_Array(5, 2) = 3
        Param_Array(6, 1) = 52
        Param_Array(6, 2) = 15
        'cut substrings and save in array
        For Ix = 1 To No_File_Properties
            Descr_Array(Ix) = Mid(VersionString, Param_Array(Ix, 1), Param_Array(Ix, 2))

        Next Ix 'ready to send on...
        ' The global Filehandle is closed and zeroed here, although this function reads only the
        ' byte array.
        FileClose(Filehandle)
        Filehandle = 0
        GetVersion_Instr = 1
        'Globals supplied include Font_Array(), Layout_Array()

    End Function


    Private Sub tmrDelay_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrDelay.Tick
        ' counter grows by one on each tick, so the ticks elapsed since it was last reset equal
        ' its value.
        counter = counter + 1

    End Sub
End Class
