' Stand-in for Microsoft Excel and its interop library, which are not to be had here: only the members
' that Data Loader calls. It keeps the cells of each worksheet; when the application is made visible it
' writes each worksheet, row by row and tab-separated, to a text file named after the sheet in the
' current folder, so that the report can be read.
Imports System.IO

Public Enum XlBordersIndex
    xlEdgeBottom = 9
End Enum

Public Enum XlLineStyle
    xlContinuous = 1
End Enum

Public Class GlobalClass
End Class

Public Class Application
    Private mVisible As Boolean

    Public Property Caption As String
    Public ReadOnly Property Workbooks As New Workbooks(Me)

    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Return Workbooks(Workbooks.Count - 1)
        End Get
    End Property

    Public ReadOnly Property Worksheets(ByVal Index As Object) As Worksheet
        Get
            Return ActiveWorkbook.Worksheets(Index)
        End Get
    End Property

    Public Property Visible As Boolean
        Get
            Return mVisible
        End Get
        Set(ByVal Value As Boolean)
            mVisible = Value
            If Value Then
                For Each Book As Workbook In Workbooks
                    For Each Sheet As Worksheet In Book.Worksheets
                        Sheet.Save()
                    Next Sheet
                Next Book
            End If
        End Set
    End Property
End Class

Public Class Workbooks
    Inherits List(Of Workbook)
    Private ReadOnly mApplication As Application

    Public Sub New(ByVal Application As Application)
        mApplication = Application
    End Sub

    Public Overloads Function Add() As Workbook
        MyBase.Add(New Workbook(mApplication))
        Return Me(Count - 1)
    End Function
End Class

Public Class Workbook
    Public ReadOnly Property Application As Application
    Public ReadOnly Property Worksheets As New Sheets
    Private ReadOnly mWindows As New List(Of Window) From {New Window}

    Public Sub New(ByVal Application As Application)
        Me.Application = Application
    End Sub

    Public ReadOnly Property Windows(ByVal Index As Integer) As Window
        Get
            Return mWindows(Index - 1)
        End Get
    End Property
End Class

Public Class Window
    Public Property Visible As Boolean
End Class

Public Class Sheets
    Inherits List(Of Worksheet)

    Public Overloads Function Add() As Worksheet
        ' A new workbook here starts with no sheet and Add appends, whereas Excel gives a new
        ' workbook at least one sheet and inserts an added sheet before the active one.
        MyBase.Add(New Worksheet With {.Name = "Sheet" & (Count + 1)})
        Return MyBase.Item(Count - 1)
    End Function

    ''' <summary>
    ''' A sheet by its name, or by its number counted from 1.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Object) As Worksheet
        Get
            ' An unknown name gives Nothing in this stub, unlike Excel, which raises an error.
            If TypeOf Index Is String Then Return Find(Function(Sheet) Sheet.Name = CStr(Index))
            Return MyBase.Item(CInt(Index) - 1)
        End Get
    End Property
End Class

Public Class Worksheet
    Private ReadOnly mCells As New Dictionary(Of Tuple(Of Integer, Integer), Range)

    Public Property Name As String

    Public Sub Activate()
    End Sub

    Public Property Cells(ByVal Row As Integer, ByVal Column As Integer) As Object
        Get
            Dim Key As Tuple(Of Integer, Integer) = Tuple.Create(Row, Column)
            If Not mCells.ContainsKey(Key) Then mCells(Key) = New Range
            Return mCells(Key)
        End Get
        Set(ByVal Value As Object)
            Cells(Row, Column).Value = Value
        End Set
    End Property

    Public ReadOnly Property Columns(ByVal Column As Integer) As Range
        Get
            ' Columns and Borders return a new object on each call and AutoFit does nothing, so
            ' formatting set through them is lost, unlike Excel.
            Return New Range
        End Get
    End Property

    Friend Sub Save()
        Dim Rows As Integer = 0
        Dim Cols As Integer = 0
        For Each Key As Tuple(Of Integer, Integer) In mCells.Keys
            Rows = Math.Max(Rows, Key.Item1)
            Cols = Math.Max(Cols, Key.Item2)
        Next Key
        Using Writer As New StreamWriter(Name & ".txt")
            For Row As Integer = 1 To Rows
                Dim Line(Cols - 1) As String
                For Col As Integer = 1 To Cols
                    Dim Cell As Range = Nothing
                    If mCells.TryGetValue(Tuple.Create(Row, Col), Cell) Then Line(Col - 1) = CStr(Cell.Value)
                Next Col
                Writer.WriteLine(String.Join(vbTab, Line))
            Next Row
        End Using
    End Sub
End Class

Public Class Range
    Public Property Value As Object
    Public ReadOnly Property Font As New Font
    Public Property HorizontalAlignment As Object
    Public Property NumberFormat As Object

    Public ReadOnly Property Borders(ByVal Index As XlBordersIndex) As Border
        Get
            Return New Border
        End Get
    End Property

    Public Sub AutoFit()
    End Sub
End Class

Public Class Font
    Public Property ColorIndex As Object
    Public Property Bold As Object
End Class

Public Class Border
    Public Property LineStyle As Object
    Public Property Weight As Object
    Public Property Color As Object
End Class
