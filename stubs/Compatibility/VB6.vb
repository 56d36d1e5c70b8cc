' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility), which is not to be
' had here: only the members that Data Loader calls.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace VB6

    ''' <summary>
    ''' A string of fixed width: Value is padded with spaces or cut to the length.
    ''' </summary>
    Public Class FixedLengthString
        Private ReadOnly mLength As Integer
        Private mValue As String

        Public Sub New(ByVal MaxChars As Integer)
            mLength = MaxChars
            Value = ""
        End Sub

        Public Property Value As String
            Get
                Return mValue
            End Get
            Set(ByVal NewValue As String)
                mValue = Left(NewValue & Space(mLength), mLength)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A control array of radio buttons, addressed by the index each button was given.
    ''' </summary>
    Public Class RadioButtonArray
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly mButtons As New Dictionary(Of Short, RadioButton)

        Public Sub New(ByVal Container As IContainer)
            Container.Add(Me)
        End Sub

        Public Sub SetIndex(ByVal Button As RadioButton, ByVal Index As Short)
            mButtons(Index) = Button
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Short) As RadioButton
            Get
                Return mButtons(Index)
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Module Support

        Public Function GetItemString(ByVal List As ComboBox, ByVal Index As Integer) As String
            Return List.GetItemText(List.Items(Index))
        End Function

        ''' <summary>
        ''' 15 twips a pixel, as at 96 dpi.
        ''' </summary>
        Public Function TwipsToPixelsY(ByVal Y As Double) As Double
            Return Y / 15
        End Function

        ''' <summary>
        ''' Formats a date with VB6 format letters: mm is the month unless it follows hours, and hh is
        ''' the hour of 24. Any other character is copied as it stands.
        ''' </summary>
        Public Function Format(ByVal Expression As Object, ByVal Style As String) As String
            Dim Pattern As New System.Text.StringBuilder
            Dim AfterHour As Boolean
            Dim I As Integer = 0
            Do While I < Len(Style)
                Dim Letter As Char = Char.ToLower(Style(I))
                Dim Run As Integer = 1
                Do While I + Run < Len(Style) AndAlso Char.ToLower(Style(I + Run)) = Letter
                    Run += 1
                Loop
                Select Case Letter
                    Case "y"c : Pattern.Append(If(Run > 2, "yyyy", "yy"))
                    Case "d"c : Pattern.Append(If(Run > 1, "dd", "%d"))
                    Case "h"c : Pattern.Append(If(Run > 1, "HH", "%H"))
                    Case "n"c : Pattern.Append(If(Run > 1, "mm", "%m"))
                    Case "s"c : Pattern.Append(If(Run > 1, "ss", "%s"))
                    Case "m"c : Pattern.Append(If(Run > 1, "", "%") & StrDup(Math.Min(Run, 2), If(AfterHour, "m"c, "M"c)))
                    Case Else
                        For J As Integer = 1 To Run
                            Pattern.Append("\"c).Append(Style(I))
                        Next J
                End Select
                If Char.IsLetter(Letter) Then AfterHour = (Letter = "h"c)
                I += Run
            Loop
            Return CDate(Expression).ToString(Pattern.ToString(), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module
End Namespace
