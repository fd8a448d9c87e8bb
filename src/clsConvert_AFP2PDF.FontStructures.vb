' Declares two private value types for the converter: one holds an AFP font's file names,
' per-character arrays and metrics, the other holds a PDF font's size, character range, widths and
' font-file details.
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Math
Imports System.Runtime.InteropServices

Partial Friend Class clsConvert_AFP2PDF

    ''' <summary>
    ''' As a Structure it is copied on assignment, but its array fields are reference types, so a
    ''' copy still shares Chars, CharWidths and CharIsValid with the original.
    ''' </summary>
    Private Structure AFPfont 'covers the real AFP font from the PTOCA
        Dim internalID As String
        Dim fntFontName As String
        Dim CF_FileName As String
        Dim CP_FileName As String
        Dim CS_FileName As String
        Dim Chars() As AFPchar
        Dim HighestCharVal As Integer 'largest character value
        Dim CharWidths() As Integer
        Dim CharIsValid() As Boolean
        Dim CharRotation As Integer
        Dim DefaultCharVal As Integer
        Dim SpaceCharVal As Integer
        Dim SpaceCharInc As Integer
        Dim ULpos As Integer
        Dim ULwidth As Double
        Dim dpiX As Integer
        Dim dpiY As Integer
        Dim maxHeight As Integer
        Dim fntTechnology As Byte
        Dim NominalVSize As Single
        Dim outlineVSize As Integer
        Dim outlineHScale As Integer
        Dim pdfFontSize As Double
        Dim pdfSpaceAdd As Double

    End Structure

    ''' <summary>
    ''' Copying this Structure also leaves CharWidths shared between the copies, since arrays are
    ''' references.
    ''' </summary>
    Private Structure PDFfont
        Dim fntFontName As String
        Dim fntPointSize As Double
        Dim FirstCharVal As Integer
        Dim lastCharVal As Integer
        Dim CharWidths() As Single 'per thousand, because the pdf /Widths is always in thousandths
        Dim fntFileName As String
        Dim fntFileLen As Long
        Dim fntFileDate As Date
        Dim fntOffset As Long
    End Structure

End Class
