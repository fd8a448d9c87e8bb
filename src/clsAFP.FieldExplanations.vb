' Maps structured-field type codes to a short mnemonic, a readable description and a nesting-depth
' change, and parses the data bytes of a few field types: coded font maps, NOP text and IM image
' output control. AFPread_GetMCFrequirements drives the font-map path: it calls one of the map
' parsers to fill arrays indexed by resource local id, looks up each coded font name as a
' resource, then gathers the non-empty names into compacted lists with counts. Each byte parser
' finds where field data begins the same way: byte 3 equal to &HD3 puts it at offset 9, anything
' else at offset 8. No state is kept between calls; results travel back only through ByRef
' parameters.
Partial Friend Class clsAFP

    '********************************************************************************************************
    '***** This is the routine that gets the explanation of each structured-field (by machine code & code) *****
    '********************************************************************************************************
    Public Sub AFP_GetFieldExplanation(afpFieldCode As Integer, Optional ByRef afp_MachineCode As String = "", Optional ByRef afp_Explanation As String = "", Optional ByRef afp_cLevelChange As Integer = 0)

        ' All three outputs are cleared before the Select so that a code matching no Case returns
        ' an empty mnemonic, an empty description and a level change of 0, and values left by an
        ' earlier call never leak through.
        afp_MachineCode = ""
        afp_Explanation = ""
        ' The level change is +1 for each "Begin" field, -1 for each "End" field and 0 otherwise,
        ' so a caller that adds them tracks nesting depth: BDT (+1), BPG (+1), EPG (-1) leaves the
        ' depth at 1.
        afp_cLevelChange = 0

        ' Select Case stops at the first matching Case, so if two of these constants ever held the
        ' same value only the earlier branch would be reached. Code order here carries no meaning
        ' beyond that.
        Select Case afpFieldCode

            ' A NOP only carries comment text (see AFP_GetNOPinfo_Bytes), so it never changes
            ' depth.
            Case AFP_NOP
                afp_MachineCode = "NOP"
                afp_Explanation = "No Operation (comment)"
                afp_cLevelChange = 0

            ' A resource group is closed by ERG further down, not by ER; the ER case closes the BR
            ' that follows.
            Case AFP_BRG
                afp_MachineCode = "BRG"
                afp_Explanation = "Begin Resource Group"
                afp_cLevelChange = +1

            Case AFP_BR
                afp_MachineCode = "BR"
                afp_Explanation = "Begin Resource"
                afp_cLevelChange = +1

            Case AFP_ER
                afp_MachineCode = "ER"
                afp_Explanation = "End Resource"
                afp_cLevelChange = -1

            Case AFP_BDT
                afp_MachineCode = "BDT"
                afp_Explanation = "Begin Document"
                afp_cLevelChange = +1

            Case AFP_BPG
                afp_MachineCode = "BPG"
                afp_Explanation = "Begin Page"
                afp_cLevelChange = +1

            Case AFP_BAG
                afp_MachineCode = "BAG"
                afp_Explanation = "Begin Active Environment Group"
                afp_cLevelChange = +1

            ' MCF1 and MCF are separate codes with their own parsers; AFPread_GetMCFrequirements
            ' picks between them using this same constant.
            Case AFP_MCF1
                afp_MachineCode = "MCF1"
                afp_Explanation = "Map Coded Font 1"
                afp_cLevelChange = 0

            Case AFP_PGD
                afp_MachineCode = "PGD"
                afp_Explanation = "Page Description"
                afp_cLevelChange = 0

            Case AFP_EAG
                afp_MachineCode = "EAG"
                afp_Explanation = "End Active Environment Group"
                afp_cLevelChange = -1

            Case AFP_BPT
                afp_MachineCode = "BPT"
                afp_Explanation = "Begin Presentation Text"
                afp_cLevelChange = +1

            Case AFP_PTX
                afp_MachineCode = "PTX"
                afp_Explanation = "Presentation Text Data"
                afp_cLevelChange = 0

            Case AFP_EPT
                afp_MachineCode = "EPT"
                afp_Explanation = "End Presentation Text"
                afp_cLevelChange = -1

            Case AFP_EPG
                afp_MachineCode = "EPG"
                afp_Explanation = "End Page"
                afp_cLevelChange = -1

            Case AFP_EDT
                afp_MachineCode = "EDT"
                afp_Explanation = "End Document"
                afp_cLevelChange = -1

            Case AFP_BII
                afp_MachineCode = "BII"
                afp_Explanation = "Begin IM Image Object"
                afp_cLevelChange = +1

            Case AFP_IOC
                afp_MachineCode = "IOC"
                afp_Explanation = "IM Image Output Control"
                afp_cLevelChange = 0

            Case AFP_IID
                afp_MachineCode = "IID"
                afp_Explanation = "IM Image Input Description"
                afp_cLevelChange = 0

            Case AFP_ICP
                afp_MachineCode = "ICP"
                afp_Explanation = "IM Image Cell Position"
                afp_cLevelChange = 0

            Case AFP_IRD
                afp_MachineCode = "IRD"
                afp_Explanation = "IM Image Raster Data"
                afp_cLevelChange = 0

            Case AFP_EII
                afp_MachineCode = "EII"
                afp_Explanation = "End IM Image Object"
                afp_cLevelChange = -1

            Case AFP_MCF
                afp_MachineCode = "MCF"
                afp_Explanation = "Map Coded Font"
                afp_cLevelChange = 0

            Case AFP_BFM
                afp_MachineCode = "BFM"
                afp_Explanation = "Begin Form Map"
                afp_cLevelChange = +1

            Case AFP_BMM
                afp_MachineCode = "BMM"
                afp_Explanation = "Begin Medium Map"
                afp_cLevelChange = +1

            ' PGP1 and PGP are kept apart only by their mnemonics; both leave depth unchanged.
            Case AFP_PGP1
                afp_MachineCode = "PGP1"
                afp_Explanation = "Page Position 1"
                afp_cLevelChange = 0

            Case AFP_PGP
                afp_MachineCode = "PGP"
                afp_Explanation = "Page Position"
                afp_cLevelChange = 0

            Case AFP_MDD
                afp_MachineCode = "MDD"
                afp_Explanation = "Medium Description"
                afp_cLevelChange = 0

            Case AFP_MCC
                afp_MachineCode = "MCC"
                afp_Explanation = "Medium Copy Count"
                afp_cLevelChange = 0

            Case AFP_MMC
                afp_MachineCode = "MMC"
                afp_Explanation = "Medium Modification Control"
                afp_cLevelChange = 0

            Case AFP_EMM
                afp_MachineCode = "EMM"
                afp_Explanation = "End Medium Map"
                afp_cLevelChange = -1

            Case AFP_EFM
                afp_MachineCode = "EFM"
                afp_Explanation = "End Form Map"
                afp_cLevelChange = -1

            Case AFP_ERG
                afp_MachineCode = "ERG"
                afp_Explanation = "End Resource Group"
                afp_cLevelChange = -1

            Case AFP_IMM
                afp_MachineCode = "IMM"
                afp_Explanation = "Invoke Medium Map"
                afp_cLevelChange = 0

            Case AFP_BIM
                afp_MachineCode = "BIM"
                afp_Explanation = "Begin Image Object"
                afp_cLevelChange = +1

            Case AFP_BOG
                afp_MachineCode = "BOG"
                afp_Explanation = "Begin Object Group"
                afp_cLevelChange = +1

            Case AFP_OBD
                afp_MachineCode = "OBD"
                afp_Explanation = "Object Area Description"
                afp_cLevelChange = 0

            Case AFP_OBP
                afp_MachineCode = "OBP"
                afp_Explanation = "Object Area Position"
                afp_cLevelChange = 0

            Case AFP_MIO
                afp_MachineCode = "MIO"
                afp_Explanation = "Map Image Object"
                afp_cLevelChange = 0

            Case AFP_IDD
                afp_MachineCode = "IDD"
                afp_Explanation = "Image Data Description"
                afp_cLevelChange = 0

            Case AFP_IPD
                afp_MachineCode = "IPD"
                afp_Explanation = "Image Picture Data"
                afp_cLevelChange = 0

            Case AFP_EIM
                afp_MachineCode = "EIM"
                afp_Explanation = "End Image Object"
                afp_cLevelChange = -1

            Case AFP_BGR
                afp_MachineCode = "BGR"
                afp_Explanation = "Begin Graphics Object"
                afp_cLevelChange = +1

            Case AFP_MGO
                afp_MachineCode = "MGO"
                afp_Explanation = "Map Graphics Object"
                afp_cLevelChange = 0

            Case AFP_GDD
                afp_MachineCode = "GDD"
                afp_Explanation = "Graphics Data Description"
                afp_cLevelChange = 0

            ' EOG is described as an environment-group end while BOG above is described as an
            ' object group, yet the pair still balances at +1 and -1.
            Case AFP_EOG
                afp_MachineCode = "EOG"
                afp_Explanation = "End Object Environment Group"
                afp_cLevelChange = -1

            Case AFP_GAD
                afp_MachineCode = "GAD"
                afp_Explanation = "Graphics Data"
                afp_cLevelChange = 0

            Case AFP_EGR
                afp_MachineCode = "EGR"
                afp_Explanation = "End Graphics Object"
                afp_cLevelChange = -1

            Case AFP_BFG
                afp_MachineCode = "BFG"
                afp_Explanation = "Begin Form Environment Group"
                afp_cLevelChange = +1

            Case AFP_EFG
                afp_MachineCode = "EFG"
                afp_Explanation = "End Form Environment Group"
                afp_cLevelChange = -1

            Case AFP_PTD
                afp_MachineCode = "PTD"
                afp_Explanation = "Presentation Text Data Description"
                afp_cLevelChange = 0

            Case AFP_BCF
                afp_MachineCode = "BCF"
                afp_Explanation = "Begin Coded Font"
                afp_cLevelChange = +1

            Case AFP_ECF
                afp_MachineCode = "ECF"
                afp_Explanation = "End Coded Font"
                afp_cLevelChange = -1

            Case AFP_CFC
                afp_MachineCode = "CFC"
                afp_Explanation = "Coded Font Control"
                afp_cLevelChange = 0

            Case AFP_CFI
                afp_MachineCode = "CFI"
                afp_Explanation = "Coded Font Index"
                afp_cLevelChange = 0

            Case AFP_BFN
                afp_MachineCode = "BFN"
                afp_Explanation = "Begin Font"
                afp_cLevelChange = +1

            Case AFP_EFN
                afp_MachineCode = "EFN"
                afp_Explanation = "End Font"
                afp_cLevelChange = -1

            Case AFP_FNC
                afp_MachineCode = "FNC"
                afp_Explanation = "Font Control"
                afp_cLevelChange = 0

            Case AFP_FNI
                afp_MachineCode = "FNI"
                afp_Explanation = "Font Index"
                afp_cLevelChange = 0

            Case AFP_FND
                afp_MachineCode = "FND"
                afp_Explanation = "Font Description"
                afp_cLevelChange = 0

            Case AFP_FNG
                afp_MachineCode = "FNG"
                afp_Explanation = "Font Patterns"
                afp_cLevelChange = 0

            Case AFP_FNM
                afp_MachineCode = "FNM"
                afp_Explanation = "Font Patterns Map"
                afp_cLevelChange = 0

            Case AFP_FNN
                afp_MachineCode = "FNN"
                afp_Explanation = "Font Name Map"
                afp_cLevelChange = 0

            Case AFP_FNO
                afp_MachineCode = "FNO"
                afp_Explanation = "Font Orientation"
                afp_cLevelChange = 0

            Case AFP_FNP
                afp_MachineCode = "FNP"
                afp_Explanation = "Font Position "
                afp_cLevelChange = 0

            Case AFP_BCP
                afp_MachineCode = "BCP"
                afp_Explanation = "Begin Code Page"
                afp_cLevelChange = +1

            Case AFP_ECP
                afp_MachineCode = "ECP"
                afp_Explanation = "End Code Page"
                afp_cLevelChange = -1

            Case AFP_CPC
                afp_MachineCode = "CPC"
                afp_Explanation = "Code Page Control"
                afp_cLevelChange = 0

            Case AFP_CPI
                afp_MachineCode = "CPI"
                afp_Explanation = "Code Page Index"
                afp_cLevelChange = 0

            Case AFP_CPD
                afp_MachineCode = "CPD"
                afp_Explanation = "Code Page Description"
                afp_cLevelChange = 0

            Case AFP_MFC
                afp_MachineCode = "MFC"
                afp_Explanation = "Medium Finishing Control"
                afp_cLevelChange = 0

            Case AFP_PMC
                afp_MachineCode = "PMC"
                afp_Explanation = "Page Modification Control"
                afp_cLevelChange = 0

            ' PTD1 returns the same description text as PTD, so a caller can tell the two apart
            ' only by the mnemonic, not by the explanation.
            Case AFP_PTD1
                afp_MachineCode = "PTD1"
                afp_Explanation = "Presentation Text Data Description"
                afp_cLevelChange = 0

            Case AFP_PFC
                afp_MachineCode = "PFC"
                afp_Explanation = "Presentaion Fidelity Control"
                afp_cLevelChange = 0

            Case AFP_CTC
                afp_MachineCode = "CTC"
                afp_Explanation = "Composed Text Control"
                afp_cLevelChange = 0

            Case AFP_BMO
                afp_MachineCode = "BMO"
                afp_Explanation = "Begin Overlay"
                afp_cLevelChange = +1

            Case AFP_EMO
                afp_MachineCode = "EMO"
                afp_Explanation = "End Overlay"
                afp_cLevelChange = -1

            Case AFP_BCA
                afp_MachineCode = "BCA"
                afp_Explanation = "Begin Color Attribute Table"
                afp_cLevelChange = +1

            Case AFP_ECA
                afp_MachineCode = "ECA"
                afp_Explanation = "End Color Attribute Table"
                afp_cLevelChange = -1

            Case AFP_CAT
                afp_MachineCode = "CAT"
                afp_Explanation = "Color Attribute Table"
                afp_cLevelChange = 0

            Case AFP_MCA
                afp_MachineCode = "MCA"
                afp_Explanation = "Map Color Attribute Table"
                afp_cLevelChange = 0

            Case AFP_BBC
                afp_MachineCode = "BBC"
                afp_Explanation = "Begin BarCode Object"
                afp_cLevelChange = +1

            Case AFP_EBC
                afp_MachineCode = "EBC"
                afp_Explanation = "End BarCode Object"
                afp_cLevelChange = -1

            Case AFP_BDA
                afp_MachineCode = "BDA"
                afp_Explanation = "BarCode Data"
                afp_cLevelChange = 0

            Case AFP_BDD
                afp_MachineCode = "BDD"
                afp_Explanation = "BarCode Data Description"
                afp_cLevelChange = 0

            Case AFP_MBC
                afp_MachineCode = "MBC"
                afp_Explanation = "Map BarCode Object"
                afp_cLevelChange = 0

            Case AFP_BDG
                afp_MachineCode = "BDG"
                afp_Explanation = "Begin Document Environment Group"
                afp_cLevelChange = +1

            Case AFP_EDG
                afp_MachineCode = "EDG"
                afp_Explanation = "End Document Environment Group"
                afp_cLevelChange = -1

            Case AFP_BDI
                afp_MachineCode = "BDI"
                afp_Explanation = "Begin Document Index"
                afp_cLevelChange = +1

            Case AFP_EDI
                afp_MachineCode = "EDI"
                afp_Explanation = "End Document Index"
                afp_cLevelChange = -1

            Case AFP_IEL
                afp_MachineCode = "IEL"
                afp_Explanation = "Index Element"
                afp_cLevelChange = 0

            Case AFP_LLE
                afp_MachineCode = "LLE"
                afp_Explanation = "Link Logical Element"
                afp_cLevelChange = 0

            Case AFP_TLE
                afp_MachineCode = "TLE"
                afp_Explanation = "Tag Logical Element"
                afp_cLevelChange = 0

            Case AFP_BSG
                afp_MachineCode = "BSG"
                afp_Explanation = "Begin Resource Environment Group"
                afp_cLevelChange = +1

            Case AFP_ESG
                afp_MachineCode = "ESG"
                afp_Explanation = "End Resource Environment Group"
                afp_cLevelChange = -1

            Case AFP_BNG
                afp_MachineCode = "BNG"
                afp_Explanation = "Begin Named Page Group"
                afp_cLevelChange = +1

            Case AFP_ENG
                afp_MachineCode = "ENG"
                afp_Explanation = "End Named Page Group"
                afp_cLevelChange = -1

            Case AFP_BOC
                afp_MachineCode = "BOC"
                afp_Explanation = "Begin Object Container"
                afp_cLevelChange = +1

            Case AFP_EOC
                afp_MachineCode = "EOC"
                afp_Explanation = "End Object Container"
                afp_cLevelChange = -1

            Case AFP_CDD
                afp_MachineCode = "CDD"
                afp_Explanation = "Container Data Description"
                afp_cLevelChange = 0

            Case AFP_OCD
                afp_MachineCode = "OCD"
                afp_Explanation = "Object Container Data"
                afp_cLevelChange = 0

            Case AFP_BPS
                afp_MachineCode = "BPS"
                afp_Explanation = "Begin Page Segment"
                afp_cLevelChange = +1

            Case AFP_EPS
                afp_MachineCode = "EPS"
                afp_Explanation = "End Page Segment"
                afp_cLevelChange = -1

            Case AFP_FGD
                afp_MachineCode = "FGD"
                afp_Explanation = "Form Environment Group Description"
                afp_cLevelChange = 0

            Case AFP_IOB
                afp_MachineCode = "IOB"
                afp_Explanation = "Include Object"
                afp_cLevelChange = 0

            Case AFP_IPG
                afp_MachineCode = "IPG"
                afp_Explanation = "Include Page"
                afp_cLevelChange = 0

            Case AFP_IPO
                afp_MachineCode = "IPO"
                afp_Explanation = "Include Page Overlay"
                afp_cLevelChange = 0

            Case AFP_IPS
                afp_MachineCode = "IPS"
                afp_Explanation = "Include Page Segment"
                afp_cLevelChange = 0

            Case AFP_MCD
                afp_MachineCode = "MCD"
                afp_Explanation = "Map Container Data"
                afp_cLevelChange = 0

            Case AFP_MDR
                afp_MachineCode = "MDR"
                afp_Explanation = "Map Data Resource"
                afp_cLevelChange = 0

            Case AFP_MMO
                afp_MachineCode = "MMO"
                afp_Explanation = "Map Medium Overlay"
                afp_cLevelChange = 0

            Case AFP_MPS
                afp_MachineCode = "MPS"
                afp_Explanation = "Map Page Segment"
                afp_cLevelChange = 0

            Case AFP_MPG
                afp_MachineCode = "MPG"
                afp_Explanation = "Map Page"
                afp_cLevelChange = 0

            Case AFP_MPO
                afp_MachineCode = "MPO"
                afp_Explanation = "Map Page Overlay"
                afp_cLevelChange = 0

            Case AFP_MSU
                afp_MachineCode = "MSU"
                afp_Explanation = "Map Suppression"
                afp_cLevelChange = 0

            Case AFP_MMT
                afp_MachineCode = "MMT"
                afp_Explanation = "Map Media Type"
                afp_cLevelChange = 0

            Case AFP_MMD
                afp_MachineCode = "MMD"
                afp_Explanation = "Map Media Destination"
                afp_cLevelChange = 0

            Case AFP_BPM
                afp_MachineCode = "BPM"
                afp_Explanation = "Begin Page Map"
                afp_cLevelChange = +1

            Case AFP_EPM
                afp_MachineCode = "EPM"
                afp_Explanation = "End Page Map"
                afp_cLevelChange = -1

            Case AFP_BDM
                afp_MachineCode = "BDM"
                afp_Explanation = "Begin Data Map"
                afp_cLevelChange = +1

            Case AFP_EDM
                afp_MachineCode = "EDM"
                afp_Explanation = "End Data Map"
                afp_cLevelChange = -1

            Case AFP_BDX
                afp_MachineCode = "BDX"
                afp_Explanation = "Begin Data Map Transmission Subcase"
                afp_cLevelChange = +1

            Case AFP_EDX
                afp_MachineCode = "EDX"
                afp_Explanation = "End Data Map Transmission Subcase"
                afp_cLevelChange = -1

            ' The description is abbreviated here; it is the only entry that ends with a period.
            Case AFP_DXD
                afp_MachineCode = "DXD"
                afp_Explanation = "Data Map Transmission Subcase Desc."
                afp_cLevelChange = 0

            Case AFP_LNC
                afp_MachineCode = "LNC"
                afp_Explanation = "Line Description Count"
                afp_cLevelChange = 0

            Case AFP_LND
                afp_MachineCode = "LND"
                afp_Explanation = "Line Description"
                afp_cLevelChange = 0

            ' IDM is the last code handled; anything beyond it takes the cleared defaults set at
            ' the top.
            Case AFP_IDM
                afp_MachineCode = "IDM"
                afp_Explanation = "Invoke Data Map"
                afp_cLevelChange = 0

        End Select

    End Sub

    ''' <summary>
    ''' Builds the lists of coded font, code page and character set names a single font-map field
    ''' needs. Each output array is filled in the order the map indexes are scanned, then cut down
    ''' to its count. When a count is 0 the array still holds one unset element, so callers must
    ''' loop by the count and not by the array length.
    ''' </summary>
    Private Sub AFPread_GetMCFrequirements(afpFileName As String, ByRef fieldData() As Byte, fieldType As Integer, fieldLength As Integer, ByRef mcfRequiredCFs() As String, ByRef cfReqCount As Integer, ByRef mcfRequiredCPs() As String, ByRef cpReqCount As Integer, ByRef mcfRequiredCSs() As String, ByRef csReqCount As Integer, openAFPfileNumber As Integer, Optional ExternalResourcePaths As String = "")

        Dim cfArray() As String
        Dim cpArray() As String
        Dim csArray() As String
        Dim highestMapCount As Integer
        Dim k As Integer
        Dim ByteSize() As Double

        ' Outputs start with room for 256 names (indexes 0 to 255), matching the largest table the
        ' map parsers allocate.
        ReDim mcfRequiredCFs(255)
        cfReqCount = 0
        ReDim mcfRequiredCPs(255)
        cpReqCount = 0
        ReDim mcfRequiredCSs(255)
        csReqCount = 0
        ReDim cfArray(255)
        ReDim cpArray(255)
        ReDim csArray(255)
        ' ByteSize is only a receiver for the point-size array that AFP_GetMCFinfo_Bytes requires;
        ' its contents are not read here.
        ReDim ByteSize(0)

        Dim resourceFileName As String
        Dim resourceIsInExternalFile As String
        Dim resourceOffset As Long
        Dim resourceLength As Integer
        Dim returnStatus As Boolean

        ' The MCF1 parser is used only when the field is an MCF1 longer than 16 bytes. An MCF1 of
        ' 16 bytes or fewer goes to the general MCF parser. The 0 passed for the map count is a
        ' literal, so whatever count the parser returns is discarded; only highestMapCount steers
        ' the loop below.
        If fieldType = AFP_MCF1 And fieldLength > 16 Then
            AFP_GetMCF1info_Bytes(fieldData, fieldLength, cfArray, cpArray, csArray, 0, highestMapCount)
        Else
            AFP_GetMCFinfo_Bytes(fieldData, fieldLength, cfArray, cpArray, csArray, ByteSize, 0, highestMapCount)
        End If

        resourceFileName = ""
        resourceIsInExternalFile = ""
        ' highestMapCount is the largest resource local id seen, so the loop visits every slot
        ' from 0 to that id, including gaps with no mapping. If no id was found it is -1 and the
        ' loop body never runs, leaving all three counts at 0.
        For k = 0 To highestMapCount
            If cfArray(k) <> "" Then
                ' A coded font name is looked up as a resource inside the print file or the
                ' external resource paths. The returned location decides how the font's own
                ' definition is read.
                returnStatus = AFPread_GetResourceInfo_EBCDIC(afpFileName, cfArray(k), resourceIsInExternalFile, resourceOffset, resourceLength, ExternalResourcePaths)
                If returnStatus = True Then
                    ' A binary comparison is case-sensitive, so the resource counts as internal
                    ' only when the returned location is exactly the same string as afpFileName.
                    ' In that case the font is read from the already-open file at resourceOffset
                    ' using openAFPfileNumber. Otherwise the location is treated as an external
                    ' file, read from position 1 with -1 in place of an open file number.
                    If StrComp(resourceIsInExternalFile, afpFileName, CompareMethod.Binary) = 0 Then
                        AFPread_GetCodedFontInfo(resourceIsInExternalFile, cfArray(k), cpArray(k), csArray(k), 0, 0, False, resourceOffset, openAFPfileNumber)
                    Else
                        AFPread_GetCodedFontInfo(resourceIsInExternalFile, cfArray(k), cpArray(k), csArray(k), 0, 0, True, 1, -1)
                    End If
                End If
                ' The coded font name is recorded whether or not the lookup succeeded, so an
                ' unresolved font still shows up as required.
                mcfRequiredCFs(cfReqCount) = cfArray(k)
                cfReqCount = cfReqCount + 1
            End If
            ' These checks run after the lookup above, so whatever cpArray(k) and csArray(k) hold
            ' at that point is what gets recorded. A map entry naming only a code page and a
            ' character set adds to those two lists but not to the coded font list.
            If cpArray(k) <> "" Then
                mcfRequiredCPs(cpReqCount) = cpArray(k)
                cpReqCount = cpReqCount + 1
            End If
            If csArray(k) <> "" Then
                mcfRequiredCSs(csReqCount) = csArray(k)
                csReqCount = csReqCount + 1
            End If
        Next k
        ' Each list is trimmed to exactly its count. For example, 3 coded fonts leave indexes 0 to
        ' 2. A count of 0 resets the array to a single empty slot instead of ReDim Preserve with
        ' -1.
        If cfReqCount = 0 Then
            ReDim mcfRequiredCFs(0)
        Else
            ReDim Preserve mcfRequiredCFs(cfReqCount - 1)
        End If
        If cpReqCount = 0 Then
            ReDim mcfRequiredCPs(0)
        Else
            ReDim Preserve mcfRequiredCPs(cpReqCount - 1)
        End If
        If csReqCount = 0 Then
            ReDim mcfRequiredCSs(0)
        Else
            ReDim Preserve mcfRequiredCSs(csReqCount - 1)
        End If

    End Sub


    ''' <summary>
    ''' Parses a font-map field into four parallel arrays indexed by resource local id. Each
    ''' repeating group begins with a length, followed by triplets that give names, an id and a
    ''' size. A group's values are stored only once its id is known. The result is trimmed to the
    ''' highest id seen, so index k always refers to id k, and any ids that were skipped remain as
    ''' empty slots.
    ''' </summary>
    Public Sub AFP_GetMCFinfo_Bytes(ByRef fieldData() As Byte, fieldLength As Integer, ByRef CodedFontNameArray() As String, ByRef CodePageNameArray() As String, ByRef CharSetNameArray() As String, ByRef OutlinePtSizeArray() As Double, ByRef mcfMapCount As Integer, ByRef mcfHighestFontNum As Integer)

        Dim cf_Name As String
        Dim cp_Name As String
        Dim cs_Name As String

        Dim pointSize As Double
        Dim pointSizeFrac As Double
        Dim triplet_Extended As String
        Dim triplet_Id As Integer
        Dim loopCounter As Integer
        Dim currRLI As Integer
        Dim rliType As Integer
        Dim highestFontNum As Integer

        Dim loopStart As Integer
        Dim loopEnd As Integer
        Dim structFieldLength As Integer
        Dim tripletCur As Integer
        Dim tripletLen As Integer
        Dim tripletID As Integer

        ' step through each map coded font triplet
        If fieldData(3) = &HD3 Then
            loopStart = 9
        Else
            loopStart = 8
        End If

        ' set to large number for now
        highestFontNum = 255

        ' The tables start at 256 slots (0 to 255) because the real highest id is only known after
        ' every group has been scanned. Names are cleared to "" because callers test for "" to
        ' mean "nothing mapped". The size array needs no clearing, since ReDim sets it to zeros.
        ReDim CodedFontNameArray(highestFontNum)
        ReDim CodePageNameArray(highestFontNum)
        ReDim CharSetNameArray(highestFontNum)
        ReDim OutlinePtSizeArray(highestFontNum)
        For loopCounter = 0 To highestFontNum
            CodedFontNameArray(loopCounter) = ""
            CodePageNameArray(loopCounter) = ""
            CharSetNameArray(loopCounter) = ""
        Next

        cp_Name = ""
        cf_Name = ""
        cs_Name = ""
        mcfMapCount = 0
        ' Starting at -1 lets any id, including 0, raise the maximum. It also marks "no id seen"
        ' for the trim at the end.
        mcfHighestFontNum = -1

        ' fieldLength bounds the scan. Groups are read one after another until the start of the
        ' next group reaches it.
        loopEnd = fieldLength

        Do While loopStart < loopEnd
            ' get the length of this structured field
            structFieldLength = Me.AFP_4BytesToLONG(0, 0, fieldData(loopStart), fieldData(loopStart + 1), 0, False)
            ' A zero group length would never advance loopStart, so the scan stops there instead
            ' of looping forever on the same bytes.
            If structFieldLength = 0 Then Exit Do

            ' reset the variables for this coded font
            currRLI = -1
            ' Values are reset per group so that a group lacking a name triplet cannot inherit the
            ' previous group's name.
            triplet_Extended = ""
            cf_Name = ""
            cs_Name = ""
            cp_Name = ""
            pointSize = 0

            ' step through the triplets & get the required info
            tripletCur = 2
            Do
                AFPfield_ReadTriplet_Bytes(fieldData, loopStart + tripletCur, tripletID, tripletLen)
                ' A triplet length below 1 would keep tripletCur in place, so the group's triplet
                ' scan ends there.
                If tripletLen < 1 Then Exit Do
                If tripletID = 2 Then
                    AFPtrip_GetFQNinfo_Bytes(fieldData, loopStart + tripletCur, triplet_Extended, triplet_Id, 0)
                    ' The sub-id returned for a type-2 triplet chooses which name it fills: &H8E
                    ' sets the coded font, &H85 the code page and &H86 the character set. Any
                    ' other sub-id is ignored. If a group repeats a kind, the later triplet wins.
                    If triplet_Id = &H8E Then
                        cf_Name = triplet_Extended
                    ElseIf triplet_Id = &H85 Then
                        cp_Name = triplet_Extended
                    ElseIf triplet_Id = &H86 Then
                        cs_Name = triplet_Extended
                    End If
                ElseIf tripletID = MODCA_TRIP_RLI Then
                    ' The id read here becomes the array index for this group. The running maximum
                    ' is kept for the final trim, even if a later group uses a smaller id.
                    AFPtrip_GetRLIinfo_Bytes(fieldData, loopStart + tripletCur, currRLI, rliType)
                    If currRLI > mcfHighestFontNum Then
                        mcfHighestFontNum = currRLI
                    End If
                ElseIf tripletID = MODCA_TRIP_FDS Then
                    ' Only the whole-number point size from this triplet is used; the fractional
                    ' part in pointSizeFrac is not stored anywhere.
                    AFPtrip_GetFDSinfo_Bytes(fieldData, loopStart + tripletCur, 0, 0, pointSize, pointSizeFrac)
                    pointSize = pointSize
                End If
                ' The next triplet starts right after this one. The loop ends once tripletCur
                ' reaches the group length, and all offsets are measured from loopStart.
                tripletCur = tripletCur + tripletLen
            Loop While tripletCur < structFieldLength

            ' copy the font info into the array
            If currRLI <> -1 Then
                CodedFontNameArray(currRLI) = cf_Name
                CodePageNameArray(currRLI) = cp_Name
                CharSetNameArray(currRLI) = cs_Name

                ' The stored size is the triplet's point size times 72. For example, a value of
                ' 0.5 gives 36 and a value of 12 gives 864. A group with no size triplet stores 0.
                OutlinePtSizeArray(currRLI) = pointSize * 72

                mcfMapCount = mcfMapCount + 1
            End If
            ' The next group begins immediately after this one's full length, regardless of how
            ' far the triplet scan actually reached.
            loopStart = loopStart + structFieldLength
        Loop

        ' Each table is trimmed to indexes 0 through the highest id. With -1 (no id seen) they
        ' become empty arrays. Errors are suppressed here, so a failed ReDim leaves that array at
        ' its full 256 slots, and error handling is restored right after.
        On Error Resume Next
        ReDim Preserve CodedFontNameArray(mcfHighestFontNum)
        ReDim Preserve CodePageNameArray(mcfHighestFontNum)
        ReDim Preserve CharSetNameArray(mcfHighestFontNum)
        ReDim Preserve OutlinePtSizeArray(mcfHighestFontNum)

        On Error GoTo 0

    End Sub


    '*********************************************************
    '***** This routine gets the information from a NOP   *****
    '***** structured field.                              *****
    '*********************************************************
    Public Sub AFP_GetNOPinfo_Bytes(ByRef fieldData() As Byte, nopFieldLength As Integer, ByRef nopText As String)

        ' The start offset follows the same byte-3 rule as the other parsers: 9 when that byte is
        ' &HD3, otherwise 8.
        Dim fieldDataStart As Integer
        If fieldData(3) = &HD3 Then
            fieldDataStart = 9
        Else
            fieldDataStart = 8
        End If

        Dim nopTextLen As Integer
        ' Everything from the data start to the end of the field is taken as text. For example, a
        ' 20-byte field with data starting at 9 yields 11 bytes. A field no longer than the start
        ' offset gives a length of 0 or less.
        nopTextLen = nopFieldLength - fieldDataStart
        nopText = ArrayB_GetString(fieldData, fieldDataStart, nopTextLen)

    End Sub


    ''' <summary>
    ''' Reads the image output control values from fixed positions after the data start. X and Y
    ''' offsets each come from three consecutive bytes, and each rotation comes from a single byte.
    ''' </summary>
    Public Sub AFP_GetIOCinfo_Bytes(ByRef fieldData() As Byte, ByRef iocOffsetX As Integer, ByRef iocOffsetY As Integer, ByRef iocRotationX As Integer, ByRef iocRotationY As Integer)


        Dim ptr As Integer

        ' The pointer uses the same data-start rule as the other parsers, so every later offset is
        ' relative to it.
        If fieldData(3) = &HD3 Then
            ptr = &H9
        Else
            ptr = &H8
        End If

        ' Each offset is built from three bytes, passed with a leading 0 as the high byte: X from
        ' ptr to ptr+2 and Y from ptr+3 to ptr+5.
        iocOffsetX = AFP_4BytesToLONG(0, fieldData(ptr + 0), fieldData(ptr + 1), fieldData(ptr + 2), 0, False)
        iocOffsetY = AFP_4BytesToLONG(0, fieldData(ptr + 3), fieldData(ptr + 4), fieldData(ptr + 5), 0, False)

        ' get the x rotation parameter
        iocRotationX = fieldData(ptr + 6)
        iocRotationX = iocRotationX * 2

        ' get the y rotation parameter
        iocRotationY = fieldData(ptr + 8)
        iocRotationY = iocRotationY * 2

    End Sub


End Class
