' Stand-in for Excel's Worksheet and Range: each address keeps what was written to it (value,
' number format, font, fill, merge, autofit), so the sheet can be read back.
Imports System.Collections.Generic

Namespace Microsoft.Office.Interop.Excel
    Public Class Worksheet
        Private ReadOnly oRanges As New Dictionary(Of String, Range)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Cells As Range
            Get
                Return Range("Cells")
            End Get
        End Property

        Public Function Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Dim cAddress As String = CStr(Cell1)
            If Not oRanges.ContainsKey(cAddress) Then oRanges(cAddress) = New Range
            Return oRanges(cAddress)
        End Function

        Public Function Columns(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Range
            Return Range(RowIndex)
        End Function
    End Class

    Public Class Range
        Private oValue As Object

        ' As in Excel, a text written to a cell that is not formatted as text ("@") is taken as a
        ' number when it reads as one, so "00123" becomes 123.
        Public Property Value2 As Object
            Get
                Return oValue
            End Get
            Set(ByVal Value As Object)
                Dim nValue As Double
                If TypeOf Value Is String AndAlso Not "@".Equals(NumberFormat) AndAlso Double.TryParse(CStr(Value), nValue) Then Value = nValue
                oValue = Value
            End Set
        End Property
        Public Property NumberFormat As Object
        Public Property MergeCells As Object = False
        Public Property AutoFitted As Boolean
        Public ReadOnly Property Font As New Font
        Public ReadOnly Property Interior As New Interior

        Public Function [Select]() As Object
            Return True
        End Function

        Public Sub Merge(Optional ByVal Across As Object = Nothing)
            MergeCells = True
        End Sub

        Public Function AutoFit() As Object
            AutoFitted = True
            Return True
        End Function
    End Class

    Public Class Font
        Public Property Name As Object
        Public Property Size As Object
        Public Property Bold As Object
        Public Property Color As Object
    End Class

    Public Class Interior
        Public Property Color As Object
    End Class
End Namespace
