' Declares plain data types: a named, indexed group field, a group holding an array of such
' fields, report kinds nested in Report, and a row-or-column fill direction.
Option Explicit On

Imports System
Imports System.Windows.Forms
Imports WRD = Microsoft.Office.Interop.Word
Imports GRA = Microsoft.Office.Interop.Graph
Imports XL = Microsoft.Office.Interop.Excel

Namespace WDReport
    Public Structure GroupFieldStruct
        Public Name As String
        ''' <summary>
        ''' Short limits Index to -32768 through 32767.
        ''' </summary>
        Public Index As Short
    End Structure

    Public Structure GroupStruct
        ''' <summary>
        ''' An unsized array, so Fields is Nothing until assigned or ReDim'd.
        ''' </summary>
        Public Fields() As GroupFieldStruct
    End Structure

    Public Class Report
        Public Enum ReportType
            VarTable
            FixTable
            Form
        End Enum
    End Class

    Public Enum FillDirection
        ByRow
        ByColumn
    End Enum

End Namespace
