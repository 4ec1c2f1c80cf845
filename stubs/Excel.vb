' Stand-in for Excel, a host program that is not rebuilt here. A workbook keeps its filled cells
' in memory and is saved as text, one line "sheet!A1<TAB>value" for each cell. Run runs no VBA.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Holds workbooks as cell maps in memory: Workbooks.Add starts a book, Range.CopyFromRecordset
    ''' fills it and Workbook.SaveAs writes it out.
    ''' </summary>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks
        Public ReadOnly Property VBE As New VBE
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                ' This is the workbook added last; with none open it throws, whereas Excel returns
                ' Nothing.
                Return Workbooks(Workbooks.Count - 1)
            End Get
        End Property

        Public Function Run(ByVal macro As String, ByVal ParamArray args() As Object) As Object
            Return Nothing
        End Function

        Public Sub Quit()
        End Sub
    End Class

    ' SaveAs writes the same text whatever the format.
    Public Enum XlFileFormat
        xlWorkbookNormal = -4143
    End Enum

    Public Class Workbooks
        Inherits List(Of Workbook)

        Public Overloads Function Add(ByVal template As String) As Workbook
            ' Fails when the template is missing. Opening the file, unlike File.Exists, honours MONO_IOMAP.
            File.OpenRead(template).Close()
            ' The book starts empty; unlike Excel, nothing of the template is copied into it.
            Dim book As New Workbook(Me)
            Add(book)
            Return book
        End Function

        Public Sub Close()
            Clear()
        End Sub
    End Class

    Public Class Workbook
        Private ReadOnly Owner As Workbooks
        Friend ReadOnly Cells As New Dictionary(Of String, String)

        Friend Sub New(ByVal owner As Workbooks)
            Me.Owner = owner
        End Sub

        ' Sheet 1 is "Sheet1".
        Public Function Sheets(ByVal index As Object) As Worksheet
            Return New Worksheet(Me, If(TypeOf index Is String, index, "Sheet" & index))
        End Function

        Public Sub SaveAs(ByVal path As String, Optional ByVal format As Object = Nothing)
            File.WriteAllLines(path, From cell In Cells Select cell.Key & vbTab & cell.Value)
        End Sub

        ''' <summary>
        ''' Nothing is saved, whatever saveChanges says, unlike Excel, which saves when it is True.
        ''' </summary>
        Public Sub Close(Optional ByVal saveChanges As Object = Nothing)
            Owner.Remove(Me)
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly Book As Workbook
        Private ReadOnly Name As String

        Friend Sub New(ByVal book As Workbook, ByVal name As String)
            Me.Book = book
            Me.Name = name
        End Sub

        Public Function Range(ByVal address As Object) As Range
            Return New Range(Book, Name, address)
        End Function
    End Class

    Public Class Range
        Private ReadOnly Book As Workbook
        Private ReadOnly Sheet, Address As String

        Friend Sub New(ByVal book As Workbook, ByVal sheet As String, ByVal address As String)
            Me.Book = book
            Me.Sheet = sheet
            Me.Address = address
        End Sub

        ' Writes the rows from the range's top-left cell down, each cut to the range's columns.
        Public Sub CopyFromRecordset(ByVal data As ADODB.Recordset)
            Dim m As Match = Regex.Match(Address, "^([A-Z]+)(\d+):([A-Z]+)(\d+)$")
            Dim firstColumn As Integer = ColumnNumber(m.Groups(1).Value)
            Dim width As Integer = ColumnNumber(m.Groups(3).Value) - firstColumn + 1
            Dim row As Integer = m.Groups(2).Value
            For Each values In data.Rows
                If row > m.Groups(4).Value Then Exit For
                For c As Integer = 0 To Math.Min(width, values.Length) - 1
                    Book.Cells(Sheet & "!" & ColumnName(firstColumn + c) & row) = values(c).ToString()
                Next
                row += 1
            Next
        End Sub

        Private Shared Function ColumnNumber(ByVal letters As String) As Integer
            For Each letter In letters
                ColumnNumber = ColumnNumber * 26 + Asc(letter) - 64
            Next
        End Function

        Private Shared Function ColumnName(ByVal number As Integer) As String
            ColumnName = ""
            Do While number > 0
                ColumnName = Chr(65 + (number - 1) Mod 26) & ColumnName
                number = (number - 1) \ 26
            Loop
        End Function
    End Class

    ' The workbook's VBA project: there is no VBA here, so every module can be removed.
    Public Class VBE
        Public ReadOnly Property ActiveVBProject As VBE
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property VBComponents As VBE
            Get
                Return Me
            End Get
        End Property

        Public Function Item(ByVal name As String) As String
            Return name
        End Function

        Public Sub Remove(ByVal component As Object)
        End Sub
    End Class

End Namespace
