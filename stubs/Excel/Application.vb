' Stand-in for Excel's Application, Workbooks and Workbook: nothing is drawn or saved; each workbook
' that Add makes stays in Workbooks.Opened, as it would stay open in Excel for the user.
Imports System.Collections.Generic

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlWBATemplate
        xlWBATWorksheet = -4167
    End Enum

    Public Class Application
        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As New Workbooks
    End Class

    Public Class Workbooks
        Public Shared ReadOnly Property Opened As New List(Of Workbook)

        Public Function Add(ByVal Template As Object) As Workbook
            Dim book As New Workbook
            Opened.Add(book)
            Return book
        End Function
    End Class

    Public Class Workbook
        Public Property Saved As Boolean = True
        Private ReadOnly oSheets As New List(Of Worksheet) From {New Worksheet}

        Public ReadOnly Property Worksheets(ByVal Index As Integer) As Worksheet
            Get
                Return oSheets(Index - 1)
            End Get
        End Property
    End Class
End Namespace
