' Checks a typed key code against the one GetKey derives from the main form's serial number,
' reporting the result through KeyInvalid (0 accepted, 1 cancelled) before closing.
Option Strict Off
Option Explicit On
Friend Class frmCodeKey
	Inherits System.Windows.Forms.Form
	
	Private Sub cmd_Cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmd_Cancel.Click
		KeyInvalid = 1
		Me.Close()
	End Sub
	
	Private Sub cmd_OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmd_OK.Click
		Dim intExitCode As Short
		Dim strResult As String
		Dim lngSerNumber As Integer
		
		If IsNumeric(Trim(txtKeyCode.Text)) = True Then
            ' Option Strict Off lets the serial text convert to Integer implicitly, so non-numeric
            ' serial text throws here.
            lngSerNumber = frmMain.txtSerialNo.Text
            intExitCode = GetKey(lngSerNumber, CodeResult)
            strResult = CodeResult
            ' Trimming both sides means stray spaces never cause a mismatch; on a mismatch the box
            ' is cleared and the dialog stays open for another try.
            If Trim(strResult) <> Trim(CStr(txtKeyCode.Text)) Then
                Errorhandler(37, "")
                txtKeyCode.Text = ""
            Else
                KeyInvalid = 0
                Me.Close()
            End If
		Else
			Errorhandler(9, "") 'Number
			Exit Sub
		End If
	End Sub
	
	Private Sub frmCodeKey_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
		txtKeyCode.Focus()
	End Sub
End Class
