' Lists numbered object kinds (page, image, text, rectangle, vector, barcode, tag, group,
' container), with zero reserved for an unknown kind.
Imports System
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Math
Imports System.Web
Imports DataMatrix.net 'BARCODE'
Imports Microsoft.Office.Interop

Public Enum XMLprn_ObjType
    Unknown = 0
    Page = 1
    Image = 2
    Text = 3
    Rect = 4
    Vector = 5
    Barcode = 6
    Tag = 7
    Group = 8
    ObjContainer = 9
End Enum
