Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports Data_Loader
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the program's main window as a user would: on a thread of its own, with an instrument
''' folder that the driver stand-in serves.
''' </summary>
Friend Module UI
    Public ReadOnly Titles As String = String.Join(vbTab, "Pt-ID", "Date", "Staff", "Distance", "Orientation", "Time", "Mode", "Flag", "Height", "Design")

    ''' <summary>
    ''' Writes an instrument (settings as "Key=Value" lines after the defaults) and points the driver
    ''' at it. Records, where given, make its E_RECORD.TXT under the titles.
    ''' </summary>
    Public Function NewInstrument(Optional ByVal Settings As String = "", Optional ByVal Records() As String = Nothing) As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "INSTRUMENT.INI"), "SerialNo=12345678" & vbLf & "ProductType=Variant" & vbLf & "ProductName=Sprinter150" & vbLf &
            "Firmware=P02.05.03" & vbLf & "Unit=0" & vbLf & "Rounding=3" & vbLf & "AverageNr=3" & vbLf & "InverseStaff=0" & vbLf &
            "Language=1" & vbLf & "Contrast=50" & vbLf & "Released=0" & vbLf & Settings.Replace(";", vbLf))
        File.WriteAllText(Path.Combine(Folder, "FONTPAGE.TXT"), "FONT 0" & vbCrLf & "; VERSION: 01.10FONT  20080215Font Page Standard  STDSample Maker   " & vbCrLf)
        File.WriteAllText(Path.Combine(Folder, "LAYOUTSS.TXT"), "SCREEN 0" & vbCrLf & "; VERSION: 01.20LAYOUT20080301Layout Standard     STDSample Maker   " & vbCrLf)
        If Records IsNot Nothing Then File.WriteAllText(Path.Combine(Folder, "E_RECORD.TXT"), Titles & vbCrLf & String.Join(vbCrLf, Records) & vbCrLf)
        Environment.SetEnvironmentVariable("INSTRUMENT_DIR", Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' The instrument's saved settings, as the driver stand-in keeps them.
    ''' </summary>
    Public Function Saved(ByVal Folder As String) As String
        Return File.ReadAllText(Path.Combine(Folder, "INSTRUMENT.INI"))
    End Function

    ''' <summary>
    ''' Shows the program's main window (its default instance) on a thread of its own, runs the body,
    ''' and closes the window.
    ''' </summary>
    Public Sub WithMainForm(ByVal Body As Action(Of frmMain))
        Dim Failure As Exception = Nothing
        Dim Worker As New Thread(
            Sub()
                Try
                    Dim Form As frmMain = Data_Loader.My.MyProject.Forms.frmMain
                    Try
                        Call New Script().Run(AddressOf Form.Show)
                        Body(Form)
                    Finally
                        Form.Close()
                    End Try
                Catch ex As Exception
                    Failure = ex
                End Try
            End Sub)
        Worker.SetApartmentState(ApartmentState.STA)
        Worker.Start()
        Assert.True(Worker.Join(120000), "the window did not finish")
        If Failure IsNot Nothing Then ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

    ''' <summary>
    ''' USB Connect, answering its prompt with OK.
    ''' </summary>
    Public Sub Connect(ByVal Form As frmMain, ParamArray ByVal Messages() As String)
        Dim Steps As Script = New Script().Answer("Connect USB Cable")
        For Each Text As String In Messages
            Steps.Answer(Text)
        Next Text
        Steps.Run(AddressOf Form.cmdUSBConnect.PerformClick)
    End Sub

    Public Sub ClickButton(ByVal Parent As Control, ByVal Text As String)
        For Each Child As Control In Parent.Controls
            If TypeOf Child Is Button AndAlso Child.Text.Replace("&", "") = Text Then
                DirectCast(Child, Button).PerformClick()
                Return
            End If
            ClickButton(Child, Text)
        Next Child
    End Sub
End Module

''' <summary>
''' The message boxes and dialogs that an action is expected to open, in order, each met by the start of
''' its text (a message box) or its name (a dialog) and answered. Any other is recorded, closed, and
''' fails the run.
''' </summary>
Friend Class Script
    Private ReadOnly mSteps As New Queue(Of KeyValuePair(Of String, Action(Of Form)))
    Private ReadOnly mUnexpected As New List(Of String)
    Private WithEvents mTimer As New System.Windows.Forms.Timer With {.Interval = 100}
    Private mBusy As Boolean

    Public Function Answer(ByVal TextStart As String, Optional ByVal Button As String = "OK") As Script
        Return Dialog(TextStart, Sub(Box) ClickButton(Box, Button))
    End Function

    Public Function Dialog(ByVal Key As String, ByVal Action As Action(Of Form)) As Script
        mSteps.Enqueue(New KeyValuePair(Of String, Action(Of Form))(Key, Action))
        Return Me
    End Function

    Public Sub Run(ByVal Action As Action)
        mTimer.Start()
        Try
            Action()
            Application.DoEvents()
        Finally
            mTimer.Stop()
        End Try
        Assert.Empty(mUnexpected)
        Assert.Empty(mSteps.Select(Function(Stp) Stp.Key))
    End Sub

    Private Sub Tick(ByVal Sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        If mBusy OrElse Application.OpenForms.Count < 2 Then Return
        Dim Top As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        If Not Top.Visible Then Return
        Dim Key As String = Top.Name
        Dim Text As FieldInfo = Top.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If Text IsNot Nothing Then Key = CStr(Text.GetValue(Top))
        If Key = "" Then Key = Top.Text
        mBusy = True
        If mSteps.Count > 0 AndAlso Key.StartsWith(mSteps.Peek().Key) Then
            Dim Stp As Action(Of Form) = mSteps.Dequeue().Value
            ' Run outside the tick, so that a dialog the action opens is answered too.
            Top.BeginInvoke(Sub()
                                mBusy = False
                                Stp(Top)
                            End Sub)
        Else
            mUnexpected.Add(Key)
            Top.BeginInvoke(Sub()
                                mBusy = False
                                Top.Close()
                            End Sub)
        End If
    End Sub
End Class
