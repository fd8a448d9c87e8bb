Partial Friend Class clsAFP

    'available data objects (value of StrucFld QTag)
    Public Const AFP_PTX As Integer = &HD3EE9B   '13889179
    Public Const AFP_PGP As Integer = &HD3B1AF   '13873583
    Public Const AFP_MDD As Integer = &HD3A688   '13870728
    Public Const AFP_MCC As Integer = &HD3A288   '13869704
    Public Const AFP_MMC As Integer = &HD3A788   '13870984
    Public Const AFP_OBD As Integer = &HD3A66B   '13870699
    Public Const AFP_MIO As Integer = &HD3ABFB   '13872123
    Public Const AFP_IDD As Integer = &HD3A6FB   '13870843

    'structured field codes (MO:DCA) of the other fields that AFP_GetFieldExplanation names
    Public Const AFP_BAG As Integer = &HD3A8C9   '13871305; Begin Active Environment Group
    Public Const AFP_EAG As Integer = &HD3A9C9   '13871561; End Active Environment Group
    Public Const AFP_BRG As Integer = &HD3A8C6   '13871302; Begin Resource Group
    Public Const AFP_BOG As Integer = &HD3A8C7   '13871303; Begin Object Environment Group
    Public Const AFP_EOG As Integer = &HD3A9C7   '13871559; End Object Environment Group
    Public Const AFP_BFG As Integer = &HD3A8C5   '13871301; Begin Form Environment Group
    Public Const AFP_EFG As Integer = &HD3A9C5   '13871557; End Form Environment Group
    Public Const AFP_FGD As Integer = &HD3A6C5   '13870789; Form Environment Group Descriptor
    Public Const AFP_EFM As Integer = &HD3A9CD   '13871565; End Form Map
    Public Const AFP_GAD As Integer = &HD3EEBB   '13889211; Graphics Data
    Public Const AFP_IRD As Integer = &HD3EE7B   '13889147; Image Raster Data
    Public Const AFP_FNC As Integer = &HD3A789   '13870985; Font Control
    Public Const AFP_FNI As Integer = &HD38C89   '13864073; Font Index
    Public Const AFP_FNG As Integer = &HD3EE89   '13889161; Font Patterns
    Public Const AFP_FNM As Integer = &HD3A289   '13869705; Font Patterns Map
    Public Const AFP_FNN As Integer = &HD3AB89   '13872009; Font Names
    Public Const AFP_FNO As Integer = &HD3AE89   '13872777; Font Orientation
    Public Const AFP_FNP As Integer = &HD3AC89   '13872265; Font Position
    Public Const AFP_MFC As Integer = &HD3A088   '13869192; Medium Finishing Control
    Public Const AFP_PMC As Integer = &HD3A7AF   '13871023; Page Modification Control
    Public Const AFP_PTD1 As Integer = &HD3A69B   '13870747; Presentation Text Descriptor Format-1
    Public Const AFP_PFC As Integer = &HD3B288   '13873800; Presentation Fidelity Control
    Public Const AFP_CTC As Integer = &HD3A79B   '13871003; Composed Text Control
    Public Const AFP_BCA As Integer = &HD3A877   '13871223; Begin Color Attribute Table
    Public Const AFP_ECA As Integer = &HD3A977   '13871479; End Color Attribute Table
    Public Const AFP_CAT As Integer = &HD3B077   '13873271; Color Attribute Table
    Public Const AFP_MCA As Integer = &HD3AB77   '13871991; Map Color Attribute Table
    Public Const AFP_BDA As Integer = &HD3EEEB   '13889259; Bar Code Data
    Public Const AFP_MBC As Integer = &HD3ABEB   '13872107; Map Bar Code Object
    Public Const AFP_BDG As Integer = &HD3A8C4   '13871300; Begin Document Environment Group
    Public Const AFP_EDG As Integer = &HD3A9C4   '13871556; End Document Environment Group
    Public Const AFP_BDI As Integer = &HD3A8A7   '13871271; Begin Document Index
    Public Const AFP_EDI As Integer = &HD3A9A7   '13871527; End Document Index
    Public Const AFP_LLE As Integer = &HD3B490   '13874320; Link Logical Element
    Public Const AFP_BSG As Integer = &HD3A8D9   '13871321; Begin Resource Environment Group
    Public Const AFP_ESG As Integer = &HD3A9D9   '13871577; End Resource Environment Group
    Public Const AFP_BOC As Integer = &HD3A892   '13871250; Begin Object Container
    Public Const AFP_EOC As Integer = &HD3A992   '13871506; End Object Container
    Public Const AFP_CDD As Integer = &HD3A692   '13870738; Container Data Descriptor
    Public Const AFP_OCD As Integer = &HD3EE92   '13889170; Object Container Data
    Public Const AFP_IOB As Integer = &HD3AFC3   '13873091; Include Object
    Public Const AFP_IPG As Integer = &HD3AFAF   '13873071; Include Page
    Public Const AFP_MCD As Integer = &HD3AB92   '13872018; Map Container Data
    Public Const AFP_MDR As Integer = &HD3ABC3   '13872067; Map Data Resource
    Public Const AFP_MPG As Integer = &HD3ABAF   '13872047; Map Page
    Public Const AFP_MSU As Integer = &HD3ABEA   '13872106; Map Suppression
    Public Const AFP_MMT As Integer = &HD3AB88   '13872008; Map Media Type
    Public Const AFP_MMD As Integer = &HD3ABCD   '13872077; Map Media Destination
    Public Const AFP_EPM As Integer = &HD3A9CB   '13871563; End Page Map
    Public Const AFP_BDM As Integer = &HD3A8CA   '13871306; Begin Data Map
    Public Const AFP_EDM As Integer = &HD3A9CA   '13871562; End Data Map
    Public Const AFP_BDX As Integer = &HD3A8E3   '13871331; Begin Data Map Transmission Subcase
    Public Const AFP_EDX As Integer = &HD3A9E3   '13871587; End Data Map Transmission Subcase
    Public Const AFP_DXD As Integer = &HD3A6E3   '13870819; Data Map Transmission Subcase Descriptor
    Public Const AFP_IDM As Integer = &HD3ABCA   '13872074; Invoke Data Map

    Public Const MODCA_OT_OL As Integer = &HFC
    Public Const GOCA_ORD_SFLW As Integer = &H11
    Public Const GOCA_ORD_EAR As Integer = &H60
    Public Const GOCA_ORD_BIMG As Integer = &HD1
    Public Const GOCA_ORD_RLINE As Integer = &HE1

    'COnstants for IOCA Image Data Triplet IDs
    Public Const IOCA_FIELD_SFS As Integer = &HF7    'specifies IOCA function set

    'Constants for PTOCA Control Sequence Intro bytes
    Public Const PTOCA_CS_NOP As Integer = &HF8    ' NO OPeration (Intro byte)
    Public Const PTOCA_CS_ESU As Integer = &HF4    ' Enable Suppression (Intro bytes)

#Region "Public functions to construct particular data objects' Fields"

    Public Function AFP_BuildPGPstring(ByVal pgpPosX As Integer, ByVal pgpPosY As Integer, ByVal pgpXrotation As Integer, ByVal pgpDuplex As Boolean) As String

        Dim dataStr As String
        Dim beg1, beg2, beg3, beg4 As Byte

        '3 bytes to each coordinate, one for x-rotation (angle/2)

        'just another way how to concatenate - no need for string builder
        dataStr = Chr(1)
        dataStr = dataStr & Chr(10)     'length of this structured field

        AFP_4BytesFromLONG(pgpPosX, 0, beg2, beg3, beg4)
        dataStr &= Chr(beg2) & Chr(beg3) & Chr(beg4)

        AFP_4BytesFromLONG(pgpPosY, 0, beg2, beg3, beg4)
        dataStr &= Chr(beg2) & Chr(beg3) & Chr(beg4)

        ' Mod 360 and then halving keeps the angle within one byte: 270 is stored as 135, and 359
        ' as 179.
        pgpXrotation = pgpXrotation Mod 360
        pgpXrotation = pgpXrotation \ 2
        dataStr &= Chr(pgpXrotation) & Chr(0)   ' (2 zero bytes follow)

        dataStr &= Chr(0)      'no NAMTYP structures for page group

        ' Duplex adds a second 10-byte entry with the same X and Y position. Its last byte is 1,
        ' where the first entry ends with 0.
        If pgpDuplex Then
            dataStr &= Chr(10)     'length of this structured field 
            AFP_4BytesFromLONG(pgpPosX, 0, beg2, beg3, beg4)
            dataStr &= Chr(beg2) & Chr(beg3) & Chr(beg4)
            AFP_4BytesFromLONG(pgpPosY, 0, beg2, beg3, beg4)
            dataStr &= Chr(beg2) & Chr(beg3) & Chr(beg4)

            pgpXrotation = (pgpXrotation * 2) Mod 360
            pgpXrotation = pgpXrotation \ 2
            dataStr &= Chr(pgpXrotation) & Chr(0)
            dataStr &= Chr(1)
        End If

        ' The prefix is built from the finished data string, so every append must happen before
        ' this line.
        AFP_BuildPGPstring = AFP_CreateFieldPrefix(AFP_PGP, dataStr) & dataStr
    End Function

    Public Function AFP_BuildMDDstring(ByVal mddWidth As Integer, ByVal mddHeight As Integer, ByVal mddDPIx As Integer, ByVal mddDPIy As Integer) As String
        '------------------------------------------------------------------------------------
        'Media Descriptor Data Object structured field (MDD)
        '------------------------------------------------------------------------------------
        'Reserved (2 bytes)     X'00' value
        'X Resolution (2 bytes)- IO medias, dots per 10 inches
        'Y Resolution (2 bytes)
        'X medium size (3 bytes)
        'Y medium size (3 bytes)
        Dim dataStr As String
        Dim beg1, beg2, beg3 As Byte

        dataStr = Chr(0) & Chr(0)

        'X Resolution (2 bytes)- IO medias, dots per 10 inches
        AFP_4BytesFromLONG(mddDPIx * 10, 0, 0, beg1, beg2)
        dataStr = dataStr & Chr(beg1) & Chr(beg2)
        'Y Resolution (2 bytes)
        AFP_4BytesFromLONG(mddDPIy * 10, 0, 0, beg1, beg2)
        dataStr = dataStr & Chr(beg1) & Chr(beg2)

        'X medium size (3 bytes)
        AFP_4BytesFromLONG(mddWidth, 0, beg1, beg3, beg2)
        dataStr = dataStr & Chr(beg1) & Chr(beg3) & Chr(beg2)

        'Y medium size (3 bytes)
        AFP_4BytesFromLONG(mddHeight, 0, beg1, beg3, beg2)
        dataStr = dataStr & Chr(beg1) & Chr(beg3) & Chr(beg2)

        dataStr = dataStr & Chr(0)
        dataStr = dataStr & Chr(3) & Chr(&H68)
        dataStr = dataStr & Chr(0)

        AFP_BuildMDDstring = AFP_CreateFieldPrefix(AFP_MDD, dataStr) & dataStr
    End Function

    Public Function AFP_BuildMCCstring(ByVal mccCopyCount As Integer) As String

        Dim dataStr As String
        Dim beg1, beg2 As Byte

        dataStr = Chr(0) & Chr(1)

        'page copy count
        AFP_4BytesFromLONG(mccCopyCount, 0, 0, beg1, beg2)
        dataStr = dataStr & Chr(beg1) & Chr(beg2)
        'reserved 
        dataStr = dataStr & Chr(0)
        dataStr = dataStr & Chr(0)

        AFP_BuildMCCstring = AFP_CreateFieldPrefix(AFP_MCC, dataStr) & dataStr
    End Function

    Public Function AFP_BuildMMCstring(ByVal mmcTrayNumber As Integer, ByVal mccJog As Boolean, _
                                    ByVal mmcDuplex As Boolean, ByVal mmcTumbleDuplex As Boolean, _
                                    ByVal mmcNup As Integer) As String

        Dim dataStr As String
        Dim beg2 As Byte

        dataStr = Chr(1)
        dataStr = dataStr & Chr(255)
        If Not mccJog Then
            beg2 = 0
        Else
            beg2 = 1
        End If

        ' &HD1 comes before the jog flag byte; &HE1, &HF4 and &HFC below likewise come before the
        ' tray, duplex and N-up bytes.
        dataStr = dataStr & Chr(&HD1) & Chr(beg2)
        ' Tray numbers wrap to one byte and 0 is raised to 1, so 256 becomes 1 and 257 becomes 1.
        mmcTrayNumber = mmcTrayNumber Mod 256
        If mmcTrayNumber = 0 Then
            mmcTrayNumber = 1
        End If
        dataStr = dataStr & Chr(&HE1) & Chr(mmcTrayNumber)
        dataStr = dataStr & Chr(&HF4)
        ' Tumble duplex wins over plain duplex: 3 is tumble, 2 is duplex and 1 is simplex.
        If mmcTumbleDuplex Then
            dataStr = dataStr + (Chr(3))
        ElseIf mmcDuplex Then
            dataStr = dataStr + (Chr(2))
        Else
            dataStr = dataStr + (Chr(1))
        End If
        ' N-up follows the same one-byte wrap, and 0 becomes 1.
        mmcNup = mmcNup Mod 256
        If mmcNup = 0 Then
            mmcNup = 1
        End If
        dataStr = dataStr & Chr(&HFC) & Chr(mmcNup)
        AFP_BuildMMCstring = AFP_CreateFieldPrefix(AFP_MMC, dataStr) & dataStr

    End Function

    ''' <summary>
    ''' this function builds string with Image Data Descriptor for given image parameters
    ''' </summary>
    Public Function AFP_BuildIDDstring(ByVal objWidth As Integer, ByVal objHeight As Integer, ByVal objDPIx As Integer, ByVal objDPIy As Integer, ByVal iocaFunctionSet As Integer, ByVal img1bit_MODCAcolorCode As Integer) As String
        Dim dataStr As String = ""
        Dim beg1, beg2, beg3, beg4 As Byte

        dataStr &= Chr(0)

        'X DPI in dpi*10
        AFP_4BytesFromLONG(objDPIx * 10, 0, 0, beg1, beg2)
        dataStr = dataStr & Chr(beg1) & Chr(beg2)

        'Y DPI in dpi*10
        AFP_4BytesFromLONG(objDPIy * 10, 0, 0, beg1, beg2)
        dataStr = dataStr & Chr(beg1) & Chr(beg2)

        'X image size in units given above - 2 bytes
        AFP_4BytesFromLONG(objWidth, 0, 0, beg1, beg2)
        dataStr = dataStr & Chr(beg1) & Chr(beg2)

        'Y image size in units given above - 2 bytes
        AFP_4BytesFromLONG(objHeight, 0, 0, beg1, beg2)
        dataStr = dataStr & Chr(beg1) & Chr(beg2)

        'IOCA Function Set triplet
        dataStr &= Chr(IOCA_FIELD_SFS) & Chr(2) & Chr(1) & Chr(iocaFunctionSet)

        ' -------------------------------------------------------
        'color value specifies how black/white should be interpreted 
        ' -------------------------------------------------------
        AFP_4BytesFromLONG(img1bit_MODCAcolorCode, 0, 0, beg1, beg2)
        dataStr &= Chr(&HF6) & Chr(4) & Chr(0) & Chr(0) & Chr(beg1) & Chr(beg2)

        AFP_BuildIDDstring = AFP_CreateFieldPrefix(AFP_IDD, dataStr) & dataStr

    End Function

    Public Function AFP_BuildMIOstring(ByVal PosAndTrim As Boolean, ByVal ScaleToFit As Boolean, ByVal CenterAndTrim As Boolean, ByVal RepAndTrim As Boolean, ByVal ScaleToFill As Boolean) As String

        ' When several flags are true, the last one checked wins, so ScaleToFill overrides all the
        ' others. With no flag set the byte stays 0.
        Dim presEss As Byte
        If PosAndTrim Then
            presEss = &H10
        End If
        If ScaleToFit Then
            presEss = &H20
        End If
        If CenterAndTrim Then
            presEss = &H30
        End If
        If RepAndTrim Then
            presEss = &H50
        End If
        If ScaleToFill Then
            presEss = &H60
        End If
        Dim dataStr As String = ""

        dataStr &= Chr(0) & Chr(5)
        dataStr &= Chr(3)
        dataStr &= Chr(4)
        dataStr &= Chr(presEss)
        Return AFP_CreateFieldPrefix(AFP_MIO, dataStr) & dataStr
    End Function

    Public Function AFP_BuildOBDstring(ByVal objWidth As Integer, ByVal objHeight As Integer, ByVal objDPIx As Integer, ByVal objDPIy As Integer, Optional ByVal descriptorPos As Byte = 1) As String
        Dim dataStr As String = ""
        ' Each group here starts with its own total length, counting the length byte itself. 3
        ' covers this group, 8 covers length, "K", two zeros and two resolutions, and 9 covers the
        ' size group.
        dataStr &= Chr(3) & "C" & Chr(descriptorPos)
        dataStr &= Chr(8) & "K" & New String(Chr(0), 2)
        Dim beg1, beg2, beg3 As Byte
        AFP_4BytesFromLONG(objDPIx * 10, 0, 0, beg1, beg2)
        dataStr = dataStr & Chr(beg1) & Chr(beg2)

        AFP_4BytesFromLONG(objDPIy * 10, 0, 0, beg1, beg2)
        dataStr = dataStr & Chr(beg1) & Chr(beg2)

        dataStr = dataStr & Chr(9) & Chr(&H4C) & Chr(2)

        ' Width and height take three bytes each, unlike the two-byte resolutions.
        AFP_4BytesFromLONG(objWidth, 0, beg1, beg3, beg2)

        dataStr = dataStr & Chr(beg1) & Chr(beg3) & Chr(beg2)

        AFP_4BytesFromLONG(objHeight, 0, beg1, beg3, beg2)

        dataStr = dataStr & Chr(beg1) & Chr(beg3) & Chr(beg2)

        Return AFP_CreateFieldPrefix(AFP_OBD, dataStr) & dataStr
    End Function

    ''' <summary>
    ''' creates PTX string to draw horizontal line using given parameters
    ''' </summary>
    Public Function AFP_BuildPTXstring_HLine(ByVal xPos As Integer, ByVal yPos As Integer, _
                                        ByVal lineLength As Integer, ByVal lineWidth As Integer, _
                                        Optional ByVal dashONlength As Integer = 0, _
                                        Optional ByVal dashOFFlength As Integer = 0, _
                                        Optional ByVal lineMODCAcolorCode As Integer = 8) As String
        Dim dataStr As String = ""
        Dim beg1, beg2 As Byte

        dataStr = dataStr & "+" & Chr(&HD3)
        ' The colour code takes two bytes. The default of 8 is written when the caller gives no
        ' colour.
        AFP_4BytesFromLONG(lineMODCAcolorCode, 0, 0, beg1, beg2)
        dataStr &= Chr(&H5) & Chr(&H75) & Chr(beg1) & Chr(beg2) & Chr(&H1)

        AFP_4BytesFromLONG(yPos, 0, 0, beg1, beg2)
        dataStr = dataStr & Chr(&H4) & Chr(&HD3) & Chr(beg1) & Chr(beg2)

        ' A non-zero dashOFFlength alone selects dashed output. With dashONlength 0 the dashes
        ' have zero length.
        If dashOFFlength = 0 Then '(dashed lines not used)
            AFP_4BytesFromLONG(xPos, 0, 0, beg1, beg2)
            dataStr = dataStr & Chr(&H4) & Chr(&HC7)
            dataStr = dataStr & Chr(beg1) & Chr(beg2)

            dataStr = dataStr & Chr(7) & Chr(&HE7)
            AFP_4BytesFromLONG(lineWidth, 0, 0, beg1, beg2)
            dataStr = dataStr & Chr(beg1) & Chr(beg2)

            AFP_4BytesFromLONG(lineLength, 0, 0, beg1, beg2)
            dataStr = dataStr & Chr(beg1) & Chr(beg2) & Chr(0)
        Else '(dashed lines used)
            ' In the dashed branch, Y is written once before the loop and only X moves per dash.
            Dim linePos As Integer
            linePos = xPos
            Do
                AFP_4BytesFromLONG(linePos, 0, 0, beg1, beg2)
                dataStr = dataStr & Chr(&H4) & Chr(&HC7)
                dataStr = dataStr & Chr(beg1) & Chr(beg2)

                dataStr = dataStr & Chr(7) & Chr(&HE7)
                AFP_4BytesFromLONG(lineWidth, 0, 0, beg1, beg2)
                dataStr = dataStr & Chr(beg1) & Chr(beg2)

                AFP_4BytesFromLONG(dashONlength, 0, 0, beg1, beg2)
                dataStr = dataStr & Chr(beg1) & Chr(beg2) & Chr(0)
                linePos = linePos + dashONlength + dashOFFlength
            Loop Until linePos > (lineLength + xPos - dashONlength)
        End If

        ' The record always ends with this two-byte PTOCA_CS_NOP entry, after either the solid or
        ' the dashed branch.
        dataStr = dataStr & Chr(2) & Chr(PTOCA_CS_NOP)
        Return AFP_CreateFieldPrefix(AFP_PTX, dataStr) & dataStr

    End Function

    ''' <summary>
    ''' creates PTX string to draw vertical line using given parameters
    ''' </summary>
    Public Function AFP_BuildPTXstring_VLine(ByVal xPos As Integer, ByVal yPos As Integer, _
                                        ByVal lineLength As Integer, ByVal lineWidth As Integer, _
                                        Optional ByVal dashONlength As Integer = 0, _
                                        Optional ByVal dashOFFlength As Integer = 0, _
                                        Optional ByVal lineMODCAcolorCode As Integer = 8) As String
        Dim dataStr As String = ""
        Dim beg1, beg2 As Byte

        dataStr = dataStr & "+" & Chr(&HD3)
        AFP_4BytesFromLONG(lineMODCAcolorCode, 0, 0, beg1, beg2)
        dataStr &= Chr(&H5) & Chr(&H75) & Chr(beg1) & Chr(beg2) & Chr(&H1)

        AFP_4BytesFromLONG(xPos, 0, 0, beg1, beg2)
        dataStr = dataStr & Chr(&H4) & Chr(&HC7)
        dataStr = dataStr & Chr(beg1) & Chr(beg2)


        If dashOFFlength = 0 Then '(dashed lines not used)
            AFP_4BytesFromLONG(yPos, 0, 0, beg1, beg2)
            dataStr = dataStr & Chr(&H4) & Chr(&HD3)
            dataStr = dataStr & Chr(beg1) & Chr(beg2)

            dataStr = dataStr & Chr(7) & Chr(&HE5)
            AFP_4BytesFromLONG(lineWidth, 0, 0, beg1, beg2)
            dataStr = dataStr & Chr(beg1) & Chr(beg2)

            AFP_4BytesFromLONG(lineLength, 0, 0, beg1, beg2)
            dataStr = dataStr & Chr(beg1) & Chr(beg2) & Chr(0)
        Else '(dashed lines used)
            Dim linePos As Integer
            linePos = yPos
            Do
                AFP_4BytesFromLONG(linePos, 0, 0, beg1, beg2)
                dataStr = dataStr & Chr(&H4) & Chr(&HD3)
                dataStr = dataStr & Chr(beg1) & Chr(beg2)

                dataStr = dataStr & Chr(7) & Chr(&HE5)
                AFP_4BytesFromLONG(lineWidth, 0, 0, beg1, beg2)
                dataStr = dataStr & Chr(beg1) & Chr(beg2)

                AFP_4BytesFromLONG(dashONlength, 0, 0, beg1, beg2)
                dataStr = dataStr & Chr(beg1) & Chr(beg2) & Chr(0)
                linePos = linePos + dashONlength + dashOFFlength
            Loop Until linePos > (lineLength + yPos - dashONlength)
        End If

        dataStr = dataStr & Chr(2) & Chr(PTOCA_CS_NOP)
        Return AFP_CreateFieldPrefix(AFP_PTX, dataStr) & dataStr

    End Function

#End Region

#Region "Extract all needed data from binary data of particular AFP structured Fields"

    ''' <summary>
    ''' extract data parameters from BDD object data (values are in Byte array)
    ''' </summary>
    Sub AFP_GetBDDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bddDPIx As Integer, ByRef bddDPIy As Integer, ByRef bddWidth As Integer, ByRef bddHeight As Integer, ByRef bddBarcodeTypeCode As Integer, ByRef bddBarcodeModifierCode As Integer, ByRef bddHRIfontID As Integer, ByRef bddMODCAcolorCode As Integer, ByRef bddModuleWidth_Inches As Double, ByRef bddElementHeight_Inches As Double, ByRef bddElementHeightMultiplier As Integer, ByRef bddElementWideToNarrowRatio As Double)
        Dim unitsFlags As Integer
        Dim unitsMultiplier As Double
        Dim data As Integer
        Dim absPointer As Integer

        'BDD object data
        'Unit of Measure Multiplier
        'X Resolution (2 bytes)
        'Y Resolution (2 bytes)
        'X Size (2 bytes)
        'Y Size (2 bytes)
        'Bar Code Type (1 byte)
        'Bar Code Modifier (1 byte)
        'Human Readable Interpretation Font Identifier (1 byte)
        'Bar Color MODCA code (2 bytes)
        'Module Width (1 byte)
        'Bar Element Height (2 bytes)
        'Bar Element Height Multiplier (1 byte)
        'Wide Element to Narrow Element Ratio ( 2 bytes)

        If fieldData(3) = &HD3 Then
            absPointer = 9
        Else
            absPointer = 8
        End If
        'Unit of Measure Multiplier (1 byte)
        unitsFlags = fieldData(absPointer)

        'X Resolution (2 bytes)- IO medias, dots per 10 inches
        unitsMultiplier = AFP_4BytesToLONG(0, 0, fieldData(absPointer + 2), fieldData(absPointer + 3), 0, False)
        ' A units flag of 1 marks the value as per 10 centimetres, so it is converted to per 10
        ' inches before dividing by 10.
        If unitsFlags = 1 Then
            'convert to per 10 inches (1 inch = 2.54 cm, so 2.54 times as many units)
            unitsMultiplier = unitsMultiplier * 2.54
        End If
        'resolution in dots per 10 inches - 1440 = 144dpi
        unitsMultiplier = unitsMultiplier / 10
        ' Assigning the Double to an Integer rounds to the nearest whole number: 1440 gives 144.
        bddDPIx = unitsMultiplier

        'Y Resolution (2 bytes)
        unitsMultiplier = AFP_4BytesToLONG(0, 0, fieldData(absPointer + 4), fieldData(absPointer + 5), 0, False)
        If unitsFlags = 1 Then
            'convert to per 10 inches (1 inch = 2.54 cm, so 2.54 times as many units)
            unitsMultiplier = unitsMultiplier * 2.54
        End If
        'resolution in dots per 10 inches - 1440 = 144dpi
        unitsMultiplier = unitsMultiplier / 10
        bddDPIy = unitsMultiplier

        'X Size (2 bytes)
        bddWidth = AFP_4BytesToLONG(0, 0, fieldData(absPointer + 6), fieldData(absPointer + 7), 0, False)

        'Y Size (2 bytes)
        bddHeight = AFP_4BytesToLONG(0, 0, fieldData(absPointer + 8), fieldData(absPointer + 9), 0, False)

        'Bar Code Type (1 byte)
        bddBarcodeTypeCode = fieldData(absPointer + 12)

        'Bar Code Modifier (1 byte)
        bddBarcodeModifierCode = fieldData(absPointer + 13)

        'Human Readable Interpretation Font Identifier (1 byte)
        bddHRIfontID = fieldData(absPointer + 14)

        'Bar Color MODCA code (2 bytes)
        bddMODCAcolorCode = AFP_4BytesToLONG(0, 0, fieldData(absPointer + 15), fieldData(absPointer + 16), 0, False)


        'Module Width (1 byte)
        '           A value of X'FF' is kept as it is.
        data = fieldData(absPointer + 17)
        ' 255 is passed on unchanged as a marker, so callers must test for 255 rather than 0.255.
        ' Any other value is in thousandths of an inch: 20 gives 0.020.
        If data <> 255 Then
            bddModuleWidth_Inches = data / 1000
        Else
            bddModuleWidth_Inches = 255
        End If

        'Bar Element Height (2 bytes)
        '           A value of X'FFFF' is kept as it is.
        bddElementHeight_Inches = AFP_4BytesToLONG(0, 0, fieldData(absPointer + 18), fieldData(absPointer + 19), 0, False)
        ' Only a value of &HFFFF stays as 65535 instead of inches. A zero Y resolution gives
        ' Infinity or NaN here rather than an exception, because this is Double division.
        If bddElementHeight_Inches <> &HFFFF Then
            'convert to inches (resolution given in dots per inch)
            bddElementHeight_Inches = bddElementHeight_Inches / bddDPIy
        End If

        'Bar Element Height Multiplier (1 byte)
        bddElementHeightMultiplier = fieldData(absPointer + 20)

        'Wide Element to Narrow Element Ratio ( 2 bytes)
        '           A value of X'FFFF' indicates that the ratio information is not contained in the descriptor.
        bddElementWideToNarrowRatio = AFP_4BytesToLONG(0, 0, fieldData(absPointer + 21), fieldData(absPointer + 22), 0, False)
        ' Only two bytes are read, and the first decimal digit becomes the whole part: 250 gives
        ' "2.50" = 2.5, 30 gives "3.0" = 3. Val is used because it always reads "." as the decimal
        ' point, whatever the culture.
        If bddElementWideToNarrowRatio <> &HFFFF Then
            'make string from integer to create double with point
            Dim intValue As Integer
            intValue = AFP_4BytesToLONG(0, 0, fieldData(absPointer + 21), fieldData(absPointer + 22), 0, False)
            Dim strValue As String
            strValue = intValue
            'first value is real, second is decimal - its best to interpret that way
            strValue = Microsoft.VisualBasic.Left(strValue, 1) & "." & Microsoft.VisualBasic.Mid(strValue, 2)
            bddElementWideToNarrowRatio = Val(strValue)
        End If
    End Sub

#End Region

End Class
