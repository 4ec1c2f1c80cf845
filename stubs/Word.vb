' Stand-in for Word, a host program that is not rebuilt here. A document records a line for each
' inserted file, page break and footer item, and is saved as that text.
Imports System.IO

Namespace Global.Microsoft.Office.Interop.Word

    Public Enum WdInformation
        wdActiveEndPageNumber = 3
    End Enum

    Public Enum WdBreakType
        wdPageBreak = 7
    End Enum

    Public Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
    End Enum

    Public Enum WdPageNumberAlignment
        wdAlignPageNumberRight = 2
    End Enum

    Public Enum WdUnits
        wdWord = 2
        wdLine = 5
        wdStory = 6
    End Enum

    Public Class Application
        Public ReadOnly Property Documents As New Documents
        Public ReadOnly Property Selection As New Selection(Me)

        ' The document added last.
        Public ReadOnly Property ActiveDocument As Document
            Get
                Return Documents.Last
            End Get
        End Property

        Public Sub Quit()
        End Sub
    End Class

    Public Class Documents
        Friend Last As Document

        Public Function Add(ByVal template As String) As Document
            ' Fails when the template is missing. Opening the file, unlike File.Exists, honours MONO_IOMAP.
            File.OpenRead(template).Close()
            Last = New Document
            Return Last
        End Function
    End Class

    Public Class Document
        Friend ReadOnly Lines As New List(Of String)

        Public Function Sections(ByVal index As Integer) As Section
            Return New Section With {.Lines = Lines}
        End Function

        Public Sub SaveAs(ByVal path As String)
            File.WriteAllLines(path, Lines)
        End Sub

        Public Sub Close()
        End Sub
    End Class

    ' Works on the active document.
    Public Class Selection
        Private ReadOnly Owner As Application

        Friend Sub New(ByVal owner As Application)
            Me.Owner = owner
        End Sub

        Public Sub InsertFile(ByVal fileName As String, ByVal range As Object, ByVal confirmConversions As Object, ByVal link As Object, ByVal attachment As Object)
            File.OpenRead(fileName).Close()
            Owner.ActiveDocument.Lines.Add("File " & fileName)
        End Sub

        Public Sub InsertBreak(ByVal type As WdBreakType)
            Owner.ActiveDocument.Lines.Add("PageBreak")
        End Sub

        ' The page count: one more than the page breaks.
        Public Function Information(ByVal type As WdInformation) As Object
            Return Owner.ActiveDocument.Lines.FindAll(Function(line) line = "PageBreak").Count + 1
        End Function

        Public Sub EndKey(ByVal unit As WdUnits)
        End Sub

        Public Sub MoveUp(ByVal unit As WdUnits, ByVal count As Integer)
        End Sub

        Public Sub Delete(ByVal unit As WdUnits, ByVal count As Integer)
        End Sub
    End Class

    ' A section's footers: what is written to them is recorded in the document.
    Public Class Section
        Friend Lines As List(Of String)

        Public Function Footers(ByVal index As WdHeaderFooterIndex) As Section
            Return Me
        End Function

        Public ReadOnly Property Range As Section
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property PageNumbers As Section
            Get
                Return Me
            End Get
        End Property

        Public WriteOnly Property Text As String
            Set(ByVal value As String)
                Lines.Add("Footer " & value)
            End Set
        End Property

        Public Sub Add(ByVal alignment As WdPageNumberAlignment, ByVal firstPage As Boolean)
            Lines.Add("PageNumbers " & alignment.ToString() & " " & firstPage)
        End Sub
    End Class

End Namespace
