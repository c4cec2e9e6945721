' Stand-in for Microsoft Graph (MSGraph, part of Microsoft Office, the host program, which is not to
' be had here). Only ExecuteMSGraphChart, which nothing calls, reaches it. The datasheet is a grid
' of cells like Excel's worksheet (and is one, so code can be shared), addressed the MSGraph way:
' column "0" is the heading column, "A" the first data column; row "0" the heading row; so
' Range("A1") is Cells(2, 2).
Namespace Microsoft.Office.Interop.Graph

    Public Class Chart
        Private ReadOnly mApplication As New Application

        Public ReadOnly Property Application As Application
            Get
                Return mApplication
            End Get
        End Property

        Public Sub Refresh()
        End Sub
    End Class

    Public Class Application
        Private ReadOnly mDataSheet As New DataSheet

        Public ReadOnly Property DataSheet As DataSheet
            Get
                Return mDataSheet
            End Get
        End Property

        Public Sub Update()
        End Sub
    End Class

    ''' <summary>Cells and Range (inherited) give Graph.Range objects.</summary>
    Public Class DataSheet
        Inherits Excel.Worksheet

        Friend Overrides Function NewRange(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As Excel.Range
            Return New Range(Me, r1, c1, r2, c2)
        End Function

        ''' <summary>Letters (or a leading "0") name the column, digits the row; "0" alone is the heading row.</summary>
        Friend Overrides Function ParseCell(a As String, ByRef r As Integer, ByRef c As Integer) As Boolean
            a = a.ToUpperInvariant()
            If a.Length > 1 AndAlso a(0) = "0"c AndAlso Char.IsDigit(a(1)) Then
                c = 1
                a = a.Substring(1)
            ElseIf Not MyBase.ParseCell(a, r, c) Then
                Return False
            Else
                If c > 0 Then c += 1
                a = a.TrimStart("ABCDEFGHIJKLMNOPQRSTUVWXYZ".ToCharArray())
            End If
            r = 0
            If a <> "" Then
                If Not Integer.TryParse(a, r) Then Return False
                r += 1
            End If
            Return True
        End Function
    End Class

    Public Class Range
        Inherits Excel.Range

        Friend Sub New(sheet As DataSheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            MyBase.New(sheet, r1, c1, r2, c2)
        End Sub
    End Class

End Namespace
