' Classifies bitmap pixels, rows and columns into four tone codes, merges runs of classified rows
' into larger blocks, and lists PSG names from an AFP file's resource array that no image catalog
' entry refers to. AFPcondenser_BreakImages_InTiles_GetDotTypes turns a bitmap into a row-major
' array of per-pixel codes. The FromDots methods reduce that array to one code per row or column
' by calling AFPcondenser_BreakImages_InTiles_GetTileType. AFPcondenser_BreakImages_CombineBlocks
' then rewrites parallel arrays of block codes and heights in place, absorbing short blocks into
' their neighbours until nothing changes. The OLD_ methods classify rows or columns directly from
' the bitmap with their own thresholds, and the resource search works on names alone, sharing no
' state with the image code.
Option Strict On
Option Explicit On
Imports System.IO.File
Imports System.Drawing.Imaging
Imports System.Web
Imports DataMatrix.net

Partial Friend Class clsAFPcondenser
    ''' <summary>
    ''' Rewrites tempBlocksTypes and tempBlockHeights in place and returns their new length in
    ''' tempBlockCount, so both arrays must hold at least tempBlockCount entries. Codes 0 to 3 are
    ''' block kinds. Code 4 marks a block that has just been absorbed and is about to be removed,
    ''' and it also stands for "no neighbour" past either end. Heights only move from one block to
    ''' another and are never dropped, so their total is kept.
    ''' </summary>
    Public Sub AFPcondenser_BreakImages_CombineBlocks(ByRef tempBlocksTypes() As Byte, ByRef tempBlockHeights() As Integer, ByRef tempBlockCount As Integer, minRowsForBlock As Integer, allowWhiteBlockRemoval As Boolean, allowGray As Boolean)
        Dim x1 As Integer
        Dim didChange As Boolean
        Dim extendThreshold As Integer
        Dim convergeCount As Integer
        Dim convergeLooped As Boolean

        ' The three tests run one after another on the same entry, so a remapped code can be
        ' remapped again. With both flags False, every 0, 1 and 2 ends as 3 (0 becomes 2, then 3).
        ' With only allowGray False, codes 0 and 1 stay and 2 becomes 3.
        For x1 = 0 To tempBlockCount - 1
            If tempBlocksTypes(x1) = 0 AndAlso allowWhiteBlockRemoval = False Then tempBlocksTypes(x1) = 2
            If tempBlocksTypes(x1) = 1 AndAlso allowWhiteBlockRemoval = False Then tempBlocksTypes(x1) = 2
            If tempBlocksTypes(x1) = 2 AndAlso allowGray = False Then tempBlocksTypes(x1) = 3
        Next
        ' With fewer than two blocks there is no neighbour to merge into, so the remapped codes
        ' are returned as they are and no compaction runs.
        If tempBlockCount < 2 Then Exit Sub
        didChange = False
        extendThreshold = minRowsForBlock \ 2
        ' Code-0 blocks are absorbed when they are shorter than this fixed 140, whatever
        ' minRowsForBlock is.
        extendThreshold = 140
        convergeCount = 1
        convergeLooped = False
        ' Each pass runs three sweeps, for code 0, code 1 and code 2, and the loop repeats while
        ' any sweep merged a block. Every merge removes one block, so the number of passes is
        ' bounded by the starting block count plus one.
        Do
            convergeLooped = False
            Dim beforeBlockType As Byte = 4
            Dim afterBlockType As Byte = 4
            ' Only interior blocks are tested, from the end toward the start, so this sweep never
            ' absorbs the first or last block. Walking downward means a removal only shifts
            ' entries that have already been visited. The For bounds are fixed when the loop
            ' starts.
            For x1 = tempBlockCount - 2 To 1 Step -1
                If x1 > 0 Then beforeBlockType = tempBlocksTypes(x1 - 1) Else beforeBlockType = 4
                If x1 < tempBlockCount - 1 Then afterBlockType = tempBlocksTypes(x1 + 1) Else afterBlockType = 4
                ' A code-0 block is absorbed when it is short or touches a code-1 block. The block
                ' before takes it if that block is 2 or 1, else the block after if it is 2 or 1,
                ' else the block before if it is 3, else the block after if it is 3. If both
                ' neighbours are 0, it stays. Example: codes [3,0,3] with heights [100,50,100]: 50
                ' is under 140 and no neighbour is 1 or 2, so the block before takes it, giving
                ' [3,3] with heights [150,100].
                If tempBlocksTypes(x1) = 0 AndAlso (tempBlockHeights(x1) < extendThreshold Or beforeBlockType = 1 Or afterBlockType = 1) Then
                    If beforeBlockType = 2 Or beforeBlockType = 1 Then
                        convergeLooped = True
                        tempBlockHeights(x1 - 1) = CInt(tempBlockHeights(x1 - 1) + tempBlockHeights(x1))
                        tempBlocksTypes(x1) = 4
                        tempBlockHeights(x1) = 0
                    ElseIf afterBlockType = 2 Or afterBlockType = 1 Then
                        convergeLooped = True
                        tempBlockHeights(x1 + 1) = CInt(tempBlockHeights(x1 + 1) + tempBlockHeights(x1))
                        tempBlocksTypes(x1) = 4
                        tempBlockHeights(x1) = 0
                    Else
                        If beforeBlockType = 3 Then
                            convergeLooped = True
                            tempBlockHeights(x1 - 1) = CInt(tempBlockHeights(x1 - 1) + tempBlockHeights(x1))
                            tempBlocksTypes(x1) = 4
                            tempBlockHeights(x1) = 0
                        ElseIf afterBlockType = 3 Then
                            convergeLooped = True
                            tempBlockHeights(x1 + 1) = CInt(tempBlockHeights(x1 + 1) + tempBlockHeights(x1))
                            tempBlocksTypes(x1) = 4
                            tempBlockHeights(x1) = 0
                        End If
                    End If
                    ' The merged block is removed from both arrays together so they stay aligned
                    ' by index, and the count is lowered to match.
                    If tempBlocksTypes(x1) = 4 Then
                        modFileAPI.ArrayB_RemoveItem(tempBlocksTypes, x1)
                        modFileAPI.ArrayINT_RemoveItem(tempBlockHeights, x1)
                        tempBlockCount -= 1
                        didChange = True
                    End If
                End If
            Next
            ' Code-1 blocks shorter than minRowsForBlock are absorbed using the same neighbour
            ' order as the code-0 sweep. This sweep also covers the first and last blocks, where
            ' the missing side reads as 4 and is never chosen. A short 1 next to another 1 joins
            ' it, which lets runs of the same code grow across passes.
            For x1 = tempBlockCount - 1 To 0 Step -1
                If tempBlocksTypes(x1) = 1 And tempBlockHeights(x1) < minRowsForBlock Then
                    If x1 > 0 Then beforeBlockType = tempBlocksTypes(x1 - 1) Else beforeBlockType = 4
                    If x1 < tempBlockCount - 1 Then afterBlockType = tempBlocksTypes(x1 + 1) Else afterBlockType = 4
                    If beforeBlockType = 2 Or beforeBlockType = 1 Then
                        convergeLooped = True
                        tempBlockHeights(x1 - 1) = CInt(tempBlockHeights(x1 - 1) + tempBlockHeights(x1))
                        tempBlocksTypes(x1) = 4
                        tempBlockHeights(x1) = 0
                    ElseIf afterBlockType = 2 Or afterBlockType = 1 Then
                        convergeLooped = True
                        tempBlockHeights(x1 + 1) = CInt(tempBlockHeights(x1 + 1) + tempBlockHeights(x1))
                        tempBlocksTypes(x1) = 4
                        tempBlockHeights(x1) = 0
                    Else
                        If beforeBlockType = 3 Then
                            convergeLooped = True
                            tempBlockHeights(x1 - 1) = CInt(tempBlockHeights(x1 - 1) + tempBlockHeights(x1))
                            tempBlocksTypes(x1) = 4
                            tempBlockHeights(x1) = 0
                        ElseIf afterBlockType = 3 Then
                            convergeLooped = True
                            tempBlockHeights(x1 + 1) = CInt(tempBlockHeights(x1 + 1) + tempBlockHeights(x1))
                            tempBlocksTypes(x1) = 4
                            tempBlockHeights(x1) = 0
                        End If
                    End If
                    If tempBlocksTypes(x1) = 4 Then
                        modFileAPI.ArrayB_RemoveItem(tempBlocksTypes, x1)
                        modFileAPI.ArrayINT_RemoveItem(tempBlockHeights, x1)
                        tempBlockCount -= 1
                        didChange = True
                    End If
                End If
            Next
            For x1 = tempBlockCount - 1 To 0 Step -1
                ' Code-2 blocks shorter than minRowsForBlock join only a neighbour coded 2 or 3,
                ' trying the block before first. A short 2 with 0 or 1 on both sides stays, so
                ' this sweep never moves height into codes 0 or 1.
                If tempBlocksTypes(x1) = 2 And tempBlockHeights(x1) < minRowsForBlock Then
                    If x1 > 0 Then beforeBlockType = tempBlocksTypes(x1 - 1) Else beforeBlockType = 4
                    If x1 < tempBlockCount - 1 Then afterBlockType = tempBlocksTypes(x1 + 1) Else afterBlockType = 4
                    If beforeBlockType = 2 Or beforeBlockType = 3 Then
                        convergeLooped = True
                        tempBlockHeights(x1 - 1) = CInt(tempBlockHeights(x1 - 1) + tempBlockHeights(x1))
                        tempBlocksTypes(x1) = 4
                        tempBlockHeights(x1) = 0
                    ElseIf afterBlockType = 2 Or afterBlockType = 3 Then
                        convergeLooped = True
                        tempBlockHeights(x1 + 1) = CInt(tempBlockHeights(x1 + 1) + tempBlockHeights(x1))
                        tempBlocksTypes(x1) = 4
                        tempBlockHeights(x1) = 0
                    End If
                    If tempBlocksTypes(x1) = 4 Then
                        modFileAPI.ArrayB_RemoveItem(tempBlocksTypes, x1)
                        modFileAPI.ArrayINT_RemoveItem(tempBlockHeights, x1)
                        tempBlockCount -= 1
                        didChange = True
                    End If
                End If
            Next
            convergeCount += 1
        Loop While convergeLooped
        ' Compacts the result. Entries still marked 4 are skipped, and a block with the same code
        ' as the last kept block is folded into it by adding heights, so afterwards no two
        ' neighbouring blocks share a code. Continuing the example, [3,3] with heights [150,100]
        ' becomes [3] with height 250.
        Dim newCount As Integer = 0
        Dim newBT() As Byte = New Byte(tempBlockCount - 1) {}
        Dim newBH() As Integer = New Integer(tempBlockCount - 1) {}
        newCount = 0
        For x1 = 0 To tempBlockCount - 1
            If tempBlocksTypes(x1) <> 4 Then
                If newCount > 0 Then
                    If newBT(newCount - 1) = tempBlocksTypes(x1) Then
                        newBH(newCount - 1) = CInt(newBH(newCount - 1) + tempBlockHeights(x1))
                        didChange = True
                        GoTo continue_X1
                    End If
                End If
                newBT(newCount) = tempBlocksTypes(x1)
                newBH(newCount) = tempBlockHeights(x1)
                newCount += 1
continue_X1:
            End If
        Next
        ' newCount is at least 1 here, because tempBlockCount started at 2 or more and a merge
        ' always leaves the receiving neighbour in place.
        ReDim Preserve newBT(newCount - 1)
        ReDim Preserve newBH(newCount - 1)
        ' The caller's arrays are replaced by these exactly sized arrays rather than edited
        ' further.
        tempBlocksTypes = newBT
        tempBlockHeights = newBH
        tempBlockCount = newCount


        Dim blockPriorityPct_1_0 As Double = 1
        Dim blockPriorityPct_2_0 As Double = 0.5
        Dim blockPriorityPct_3_0 As Double = 0.5
        Dim blockPriorityPct_2_1 As Double = 0.5
        Dim blockPriorityPct_3_1 As Double = 0.5
        Dim blockPriorityPct_3_2 As Double = 0.5
        Dim blockPriPct As Double = 0.5
        Dim priBT_A As Byte = 0
        Dim priBT_B As Byte = 1
        Dim priBT_C As Byte = 2
        Dim priBT_D As Byte = 3
        Dim priBT_T As Byte = 4
        Dim blockType_before As Byte = 4
        Dim blockType_this As Byte = 4
        Dim blockType_after As Byte = 4
        Dim blockHeight_group As Integer
        If tempBlockCount > 1 And 1 = 0 Then
            For x1 = tempBlockCount - 1 To 0 Step -1
                If x1 = 0 Then
                    blockType_before = tempBlocksTypes(x1 + 1)
                    blockType_this = tempBlocksTypes(x1 + 0)
                    blockType_after = tempBlocksTypes(x1 + 1)
                    blockHeight_group = CInt(tempBlockHeights(x1 + 0) + tempBlockHeights(x1 + 1))
                ElseIf x1 = tempBlockCount - 1 Then
                    blockType_before = tempBlocksTypes(x1 - 1)
                    blockType_this = tempBlocksTypes(x1 + 0)
                    blockType_after = tempBlocksTypes(x1 - 1)
                    blockHeight_group = CInt(tempBlockHeights(x1 - 1) + tempBlockHeights(x1 + 0))
                Else
                    blockType_before = tempBlocksTypes(x1 - 1)
                    blockType_this = tempBlocksTypes(x1 + 0)
                    blockType_after = tempBlocksTypes(x1 + 1)
                    blockHeight_group = CInt(tempBlockHeights(x1 - 1) + tempBlockHeights(x1 + 0) + tempBlockHeights(x1 + 1))
                End If
                Dim useThis As Boolean = False
                Select Case blockType_this
                    Case priBT_A
                        useThis = True
                        If blockType_before = priBT_B Then blockPriPct = blockPriorityPct_1_0
                        If blockType_before = priBT_C Then blockPriPct = blockPriorityPct_2_0
                        If blockType_before = priBT_D Then blockPriPct = blockPriorityPct_3_0
                    Case priBT_B
                        If blockType_before = priBT_C Or blockType_before = priBT_D Then useThis = True
                        If blockType_before = priBT_C Then blockPriPct = blockPriorityPct_2_1
                        If blockType_before = priBT_D Then blockPriPct = blockPriorityPct_3_1
                    Case priBT_C
                        If blockType_before = priBT_D Then useThis = True
                        blockPriPct = blockPriorityPct_3_2
                End Select
                If useThis = True Then
                    If blockType_before = blockType_after AndAlso blockType_before <> blockType_this Then
                        If tempBlockHeights(x1) <= blockHeight_group * blockPriPct Then
                            tempBlocksTypes(x1) = blockType_before
                            didChange = True
                        End If
                    End If
                End If
            Next
        End If
        If didChange Then
        End If


    End Sub
    ''' <summary>
    ''' Fills retDotTypes with one code per pixel, row by row, so pixel (x, y) sits at y * Width +
    ''' x. A pixel is neutral when each of its first three bytes lies within
    ''' AFPimgBrk_ColorTolerancePct of their mean. A neutral pixel with a mean of at least 255 minus
    ''' that tolerance gets 0, one with a mean of 25 or less gets 1, and any other neutral pixel
    ''' gets 2. Any non-neutral pixel gets 3.
    ''' </summary>
    Public Sub AFPcondenser_BreakImages_InTiles_GetDotTypes(inpImage As Bitmap, ByRef retDotTypes() As Byte, allowW As Boolean)
        Dim bt_unknown As Byte = 0
        Dim bt_black As Byte = 1
        Dim bt_gray As Byte = 2
        Dim bt_white As Byte = 3
        Dim tempArr() As Byte = New Byte(0) {}
        Dim tempInt As Integer
        Dim stride_current As Integer
        ' Image_GetBytes supplies the pixel bytes and the stride. The absolute stride is the
        ' distance between rows, and only the first Width * bytes-per-pixel bytes of each row are
        ' read, which skips row padding.
        modDC.Image_GetBytes(inpImage, tempArr, inpImage.PixelFormat, tempInt)
        stride_current = Math.Abs(tempInt)
        ReDim retDotTypes((inpImage.Width * inpImage.Height) - 1)
        ' Bytes per pixel comes from the pixel format. The tests below read three bytes of every
        ' pixel, so the format must have at least 24 bits per pixel.
        Dim tempBytesPerPixel As Integer = Image.GetPixelFormatSize(inpImage.PixelFormat) \ 8
        Dim stride_line As Integer = CInt(inpImage.Width * tempBytesPerPixel)
        Dim byteA() As Byte = New Byte(tempBytesPerPixel - 1) {}
        Dim isDotBlank As Boolean = False
        Dim isDotBlack As Boolean = False
        Dim isDotGray As Boolean = False
        Dim isDotWhite As Boolean = False
        Dim isTargetDone As Boolean = False
        Dim isTargetWhite As Boolean = False
        Dim isTargetBlack As Boolean = False
        Dim colorTolerance As Integer = AFPimgBrk_ColorTolerancePct
        Dim grayAvgLim As Integer = 25
        Dim whiteTolerance As Integer = AFPimgBrk_ColorTolerancePct
        Dim comparerW As Integer = 16777215
        Dim x1 As Integer
        Dim y As Integer
        Dim pixelIndex As Integer = 0
        Dim offset_temp As Integer = 0
        Dim offset_line As Integer = 0
        Dim offset_col As Integer = 0
        For y = 0 To inpImage.Height - 1
            isTargetWhite = True
            isTargetDone = True
            isTargetBlack = True
            isDotBlank = True
            offset_temp = stride_current * y
            comparerW = 16777215
            For x1 = 0 To stride_line - 1 Step tempBytesPerPixel
                Array.Copy(tempArr, offset_temp + x1, byteA, 0, tempBytesPerPixel)
                isDotBlack = True
                isDotGray = True
                isDotWhite = True
                ' Channel order does not matter, because only the mean and each byte's distance
                ' from it are used. Example with a tolerance of 10: bytes 200, 205, 210 give a
                ' mean of 205 and distances of at most 5; 205 is below 245 and above 25, so the
                ' code is 2. Bytes 0, 0, 255 give a mean of 85 and a distance of 170, so the code
                ' is 3.
                Dim avg As Double = (CInt(byteA(0)) + byteA(1) + byteA(2))
                avg /= 3
                If Math.Abs(avg - byteA(0)) > colorTolerance OrElse Math.Abs(avg - byteA(1)) > colorTolerance OrElse Math.Abs(avg - byteA(2)) > colorTolerance Then
                    isDotGray = False
                    isDotBlack = False
                    isDotWhite = False
                Else
                    If avg < 255 - whiteTolerance Then
                        isDotWhite = False
                        If avg > grayAvgLim Then isDotBlack = False
                    End If
                End If
                ' A near-white neutral pixel still has isDotBlack True, because the darkness test
                ' runs only below the white limit. The white test therefore has to come first, and
                ' the first True flag decides the code.
                If (isDotWhite = True) Then
                    retDotTypes(pixelIndex) = bt_unknown
                ElseIf isDotBlack = True Then
                    retDotTypes(pixelIndex) = bt_black
                ElseIf isDotGray = True Then
                    retDotTypes(pixelIndex) = bt_gray
                    If isDotBlack Then isDotBlack = isDotBlack
                Else
                    retDotTypes(pixelIndex) = bt_white
                End If
                ' pixelIndex advances once per pixel across all rows, independent of the stride,
                ' which is what makes the output row-major with no padding.
                pixelIndex += 1

            Next
            offset_temp += stride_current
        Next
        Dim doBlackToWhite As Boolean = False
        If doBlackToWhite Then
            pixelIndex = 0
            For y = 0 To inpImage.Height - 1
                For x1 = 0 To inpImage.Width - 1
                    If retDotTypes(pixelIndex) = bt_black Then
                        Dim isDone As Boolean = False
                        If isDone = False Then
                            For offset_line = x1 - 1 To 0 Step -1
                                offset_col = inpImage.Width * y + offset_line
                                If retDotTypes(offset_col) = bt_white OrElse retDotTypes(offset_col) = bt_gray Then
                                    isDone = True
                                    Exit For
                                End If
                            Next
                        End If
                        If isDone = False Then
                            For offset_line = y - 1 To 0 Step -1
                                offset_col = inpImage.Width * offset_line + x1
                                If retDotTypes(offset_col) = bt_white OrElse retDotTypes(offset_col) = bt_gray Then
                                    isDone = True
                                    Exit For
                                End If
                            Next
                        End If
                        If isDone = True Then
                            retDotTypes(offset_col) = bt_white
                        End If
                    End If
                    pixelIndex += 1
                Next
            Next
        End If
        tempArr = New Byte(0) {}
    End Sub
    ''' <summary>
    ''' The height is the dot count divided by imgW using integer division, so imgW must be non-zero
    ''' and a trailing partial row is ignored. Each row is passed to
    ''' AFPcondenser_BreakImages_InTiles_GetTileType with the arguments 0, the row index, imgW and
    ''' 1, and the returned code becomes that row's entry.
    ''' </summary>
    Public Sub AFPcondenser_BreakImages_GetRowTypes_FromDots(ByRef dotTypes() As Byte, imgW As Integer, ByRef retRowTypes() As Byte, allowW As Boolean)
        Dim imgH As Integer = dotTypes.Length \ imgW
        ReDim retRowTypes(imgH - 1)
        Dim x1 As Integer
        For x1 = 0 To imgH - 1
            retRowTypes(x1) = AFPcondenser_BreakImages_InTiles_GetTileType(dotTypes, imgW, 0, x1, imgW, 1)
        Next
    End Sub
    ''' <summary>
    ''' Columns use the same tile call with the column index, 0, 1 and the image height.
    ''' retColumnTypes gets one entry per column, and dotTypes must hold imgW entries per row.
    ''' </summary>
    Public Sub AFPcondenser_BreakImages_GetColumnTypes_FromDots(ByRef dotTypes() As Byte, imgW As Integer, ByRef retColumnTypes() As Byte, allowW As Boolean)
        Dim imgH As Integer = dotTypes.Length \ imgW
        ReDim retColumnTypes(imgW - 1)
        Dim x1 As Integer
        For x1 = 0 To imgW - 1
            retColumnTypes(x1) = AFPcondenser_BreakImages_InTiles_GetTileType(dotTypes, imgW, x1, 0, 1, imgH)
        Next

    End Sub
    ''' <summary>
    ''' Classifies each bitmap row directly from its pixels, with one tolerance for both ends. The
    ''' row gets 0 when every pixel is neutral and within the tolerance of 255 and allowW is True.
    ''' It gets 1 when every pixel is neutral and either that light or no darker than the tolerance,
    ''' 2 when every pixel is neutral, and 3 when any pixel is not neutral. The dark limit here is
    ''' the tolerance itself, not the fixed 25 used for dot codes.
    ''' </summary>
    Public Sub OLD_AFPcondenser_BreakImages_GetRowTypes(inpImage As Bitmap, ByRef retRowTypes() As Byte, allowW As Boolean)
        Dim tempArr() As Byte = New Byte(0) {}
        Dim tempInt As Integer
        modDC.Image_GetBytes(inpImage, tempArr, inpImage.PixelFormat, tempInt)
        Dim stride_current As Integer = Math.Abs(tempInt)
        ReDim retRowTypes(inpImage.Height - 1)
        Dim tempBytesPerPixel As Integer = Image.GetPixelFormatSize(inpImage.PixelFormat) \ 8
        Dim stride_line As Integer = CInt(inpImage.Width * tempBytesPerPixel)
        Dim byteA() As Byte = New Byte(tempBytesPerPixel - 1) {}
        Dim avgBitmapB As Boolean = False
        Dim avgBitmapBL As Boolean = False
        Dim avgBitmapW As Boolean = False
        Dim avgBitmapG As Boolean = False
        Dim isTargetDone As Boolean = False
        Dim isTargetWhite As Boolean = False
        Dim isTargetBlack As Boolean = False
        Dim colorTolerance As Integer = AFPimgBrk_ColorTolerancePct
        Dim comparerW As Integer = 16777215
        Dim y As Integer
        Dim offset_line As Integer = 0
        For y = 0 To inpImage.Height - 1
            avgBitmapG = True
            isTargetDone = True
            isTargetWhite = True
            isTargetBlack = True
            offset_line = stride_current * y
            comparerW = 16777215
            Dim x As Integer
            For x = 0 To stride_line - 1 Step tempBytesPerPixel
                Array.Copy(tempArr, offset_line + x, byteA, 0, tempBytesPerPixel)
                avgBitmapB = True
                avgBitmapBL = True
                avgBitmapW = True
                Dim avg As Double = (CInt(byteA(0)) + byteA(1) + byteA(2))
                avg /= 3
                If Math.Abs(avg - byteA(0)) > colorTolerance OrElse Math.Abs(avg - byteA(1)) > colorTolerance OrElse Math.Abs(avg - byteA(2)) > colorTolerance Then
                    avgBitmapBL = False
                    avgBitmapB = False
                    avgBitmapW = False
                Else
                    If avg < 255 - colorTolerance Then
                        avgBitmapW = False
                        If avg > colorTolerance Then avgBitmapB = False
                    End If
                End If
                ' Within a row the three row flags only ever go from True to False, so each one
                ' means that every pixel read so far passed the matching test.
                If avgBitmapW = False Then
                    avgBitmapG = False
                End If

                If avgBitmapB = False Then
                    isTargetDone = False
                    avgBitmapG = False
                End If

                If avgBitmapBL = False Then
                    isTargetWhite = False
                    isTargetDone = False
                    avgBitmapG = False
                End If

                If isTargetWhite = False Then
                End If
            Next x
            ' Without allowW, an all-light row falls through to code 1, because its pixels also
            ' kept avgBitmapB True.
            If avgBitmapG Then
                If allowW = False Then avgBitmapG = False
            End If
            If avgBitmapG Then
                retRowTypes(y) = 0
            ElseIf isTargetDone Then
                retRowTypes(y) = 1
            ElseIf isTargetWhite Then
                retRowTypes(y) = 2
            Else
                retRowTypes(y) = 3
            End If
            offset_line += stride_current
        Next y
        ' Extends each code-3 row down by one row over a following 0 or 1. Going from the bottom
        ' up, each row is compared with its predecessor before that predecessor can change, so the
        ' extension does not cascade: [3,0,0] becomes [3,3,0].
        For y = inpImage.Height - 1 To 1 Step -1
            If retRowTypes(y - 1) = 3 Then
                If retRowTypes(y) = 0 Or retRowTypes(y) = 1 Then
                    retRowTypes(y) = 3
                End If
            End If
        Next
        tempArr = New Byte(0) {}
    End Sub
    ''' <summary>
    ''' Column counterpart of the row method, using the same tests. It reads each pixel at stride *
    ''' y + x * bytes per pixel, reports the codes as the letters W, B, G and C instead of 0 to 3,
    ''' and has no extension step.
    ''' </summary>
    Public Sub OLD_AFPcondenser_BreakImages_GetColumnTypes(inpImage As Bitmap, ByRef retColTypes() As String, allowW As Boolean)
        Dim tempArr() As Byte = New Byte(0) {}
        Dim tempInt As Integer
        modDC.Image_GetBytes(inpImage, tempArr, inpImage.PixelFormat, tempInt)
        Dim stride_current As Integer = Math.Abs(tempInt)
        ReDim retColTypes(inpImage.Width - 1)
        Dim tempBytesPerPixel As Integer = Image.GetPixelFormatSize(inpImage.PixelFormat) \ 8
        Dim stride_line As Integer = CInt(inpImage.Width * tempBytesPerPixel)
        Dim byteA() As Byte = New Byte(tempBytesPerPixel - 1) {}
        Dim avgBitmapB As Boolean = False
        Dim avgBitmapBL As Boolean = False
        Dim avgBitmapW As Boolean = False
        Dim avgBitmapG As Boolean = False
        Dim isTargetDone As Boolean = False
        Dim isTargetWhite As Boolean = False
        Dim isTargetBlack As Boolean = False
        Dim colorTolerance As Integer = AFPimgBrk_ColorTolerancePct
        Dim comparerW As Integer = 16777215
        Dim x As Integer
        Dim pixelIndex As Integer = 0
        For x = 0 To inpImage.Width - 1
            avgBitmapG = True
            isTargetDone = True
            isTargetWhite = True
            isTargetBlack = True
            comparerW = 16777215
            Dim y As Integer
            For y = 0 To inpImage.Height - 1
                pixelIndex = stride_current * y + x * tempBytesPerPixel
                Array.Copy(tempArr, pixelIndex, byteA, 0, tempBytesPerPixel)
                avgBitmapB = True
                avgBitmapBL = True
                avgBitmapW = True
                Dim avg As Double = (CInt(byteA(0)) + byteA(1) + byteA(2))
                avg /= 3
                If Math.Abs(avg - byteA(0)) > colorTolerance OrElse Math.Abs(avg - byteA(1)) > colorTolerance OrElse Math.Abs(avg - byteA(2)) > colorTolerance Then
                    avgBitmapBL = False
                    avgBitmapB = False
                    avgBitmapW = False
                Else
                    If avg < 255 - colorTolerance Then
                        avgBitmapW = False
                        If avg > colorTolerance Then avgBitmapB = False
                    End If
                End If
                If avgBitmapW = False Then
                    avgBitmapG = False
                End If

                If avgBitmapB = False Then
                    isTargetDone = False
                    avgBitmapG = False
                End If

                If avgBitmapBL = False Then
                    isTargetWhite = False
                    isTargetDone = False
                    avgBitmapG = False
                End If

                If isTargetWhite = False Then
                End If
            Next y
            If avgBitmapG Then
                If allowW = False Then avgBitmapG = False
            End If
            If avgBitmapG Then
                retColTypes(x) = "W"
            ElseIf isTargetDone Then
                retColTypes(x) = "B"
            ElseIf isTargetWhite Then
                retColTypes(x) = "G"
            Else
                retColTypes(x) = "C"
            End If
        Next x
        tempArr = New Byte(0) {}
    End Sub
    ''' <summary>
    ''' Collects the names from the file's resource array that match no entry of
    ''' tempAFPImgToPSOCAcatalog exactly, and returns them in unusedPSGs. The function returns True
    ''' on every path, so the array carries the whole result.
    ''' </summary>
    Public Function AFPcondenser_AnalyzeImages_FindUnusedPSGs(afpFileName As String, afpFileNumber As Long, ByRef unusedPSGs() As String) As Boolean
        Dim MAX_PAGECOUNT As Integer = 10000000
        Dim tempAFPImgNameCatalog(0) As String
        Dim tempAFPImgToOLRcatalog(0) As String
        Dim tempAFPImgToPSGcatalog(0) As String
        Dim tempAFPImgToPSEGCOMcatalog(0) As String
        Dim tempAFPImgToPSOCAcatalog(0) As String
        Dim tempAFPImgCatalogCount As Integer
        Dim tempAFPOLRImageAreaName(0) As String
        Dim tempAFPOLRImageAreaPSG(0) As String
        Dim tempAFPOLRImagePlacementName(0) As String
        Dim tempAFPOLRImagePlacementPSG(0) As String
        Dim tempAFPpageOffsets(0) As Long
        Dim tempAFPpageOffsets_count As Integer
        ' Page offsets are requested for up to one more than MAX_PAGECOUNT pages. When the count
        ' reaches the limit, the search is abandoned and unusedPSGs becomes a one-element array
        ' holding Nothing.
        modAFP.AFPfile_GetPageOffsetArray(afpFileName, tempAFPpageOffsets, tempAFPpageOffsets_count, MAX_PAGECOUNT + 1, 1, afpFileNumber)
        If tempAFPpageOffsets_count >= MAX_PAGECOUNT Then
            ReDim unusedPSGs(0)
            Return True
        End If
        ' Page requirements are read starting at the first page offset. Of its outputs, only
        ' tempAFPImgToPSOCAcatalog and tempAFPImgCatalogCount are used below.
        modAFP.AFPread_GetPageRequirements(afpFileName, tempAFPpageOffsets(0), 999999999, tempAFPImgNameCatalog, 0, tempAFPImgToOLRcatalog, 0, tempAFPImgToPSGcatalog, 0, tempAFPImgToPSEGCOMcatalog, 0, tempAFPImgToPSOCAcatalog, tempAFPImgCatalogCount, tempAFPOLRImageAreaName, 0, tempAFPOLRImageAreaPSG, tempAFPOLRImagePlacementName, 0, tempAFPOLRImagePlacementPSG, 0, True, False, "")

        Dim allPSG(0) As String
        Dim allPSG_count As Integer

        modAFP.AFPread_GetFileResourceArray(afpFileName, allPSG, allPSG_count, 251)
        Dim loopcount As Integer = 0

        ' Sized for the case where every resource is unused, with one spare slot, then trimmed to
        ' the number actually found.
        ReDim unusedPSGs(allPSG_count)
        Dim thisIMG_index As Integer
        thisIMG_index = -1
        Dim x1 As Integer
        Dim x2 As Integer
        ' Each resource name is searched linearly in the catalog, so the cost grows with resource
        ' count times catalog count. The first exact string match marks the resource as used.
        For x1 = 0 To allPSG_count - 1
            thisIMG_index = -1
            For x2 = 0 To tempAFPImgCatalogCount - 1
                If tempAFPImgToPSOCAcatalog(x2) = allPSG(x1) Then
                    thisIMG_index = x2
                    Exit For
                End If
            Next
            If thisIMG_index = -1 Then
                unusedPSGs(loopcount) = allPSG(x1)
                loopcount += 1
            End If
        Next
        ' When no resource is unused, the array is not trimmed and keeps allPSG_count + 1 slots,
        ' all Nothing, so its length alone does not give the number of unused names.
        If loopcount > 0 Then
            ReDim Preserve unusedPSGs(loopcount - 1)
        End If
        Return True
    End Function
End Class
