' Translates one PCL field code into a short machine label and a readable description by comparing
' the code against the module's PCL_ constants in a single Select Case. Results come back only
' through the three ByRef parameters. All are optional, so a caller can ask for just the label,
' just the description, or both. Every branch sets all three outputs, and the third output is zero
' in every branch. A code that matches no Case falls through to a final branch that returns the
' code itself as the label.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Text
Partial Module modPCL

  ''' <summary>
  ''' Gets the human explanation of a PCL (Printer Command Language) field given
  '''   its field code...including optionally the convenience machine-code defined
  '''   in Modules modPCL.
  ''' </summary>
  ''' <param name="pclFieldCode">The 3-character PCL field code,
  '''   without leading ESC or CSI character and without trailing data</param>
  ''' <param name="pcl_MachineCode">[optional] The user-friendly
  '''   variable name, or '' if field unrecognized.</param>
  ''' <param name="pcl_Explanation">[optional] The human-friendly
  '''   explanation, or "Unknown Command" if field unrecognized.</param>
  ''' <param name="pcl_cLevelChange">[optional] 0 so far always.</param>
  Public Sub PCL_GetFieldExplanation(ByVal pclFieldCode As String,
        Optional ByRef pcl_MachineCode As String = "",
        Optional ByRef pcl_Explanation As String = "",
        Optional ByRef pcl_cLevelChange As Integer = 0)

    ' Holds the value used as the Select Case subject. It is a plain copy of the whole input, so
    ' nothing is cut down to two characters or otherwise extracted before matching.
    Dim PCLfld As String   'extracted 2-char field command < RangeEndChar
    ' All three ByRef outputs are cleared first so they hold defined values before any branch
    ' runs. Every branch below assigns all three again, so a branch edited to skip one would leave
    ' this cleared value in place rather than whatever the caller passed in.
    pcl_MachineCode = ""
    pcl_Explanation = ""
    pcl_cLevelChange = 0   'no level change for most PCL fields

    ' The whole input is compared as given, with no trimming. For example, passing the value of
    ' PCL_JOB_PrnReset sets the label to JOB_Reset, the description to Printer Reset and the third
    ' output to zero.
    PCLfld = pclFieldCode
    ' Select Case stops at the first Case whose value equals the input, and later Cases are never
    ' tested. If two constants ever share a value, only the earlier branch can be reached. The
    ' grouping into command families below is for readability only and does not change the result.
    Select Case PCLfld
      '----------------------------------------------------------------------------------
      '   A) "pclFieldCode" CONTROL CODES
      '----------------------------------------------------------------------------------
      Case PCL_Text                 '"&l0e"
        pcl_MachineCode = "TEXT"
        pcl_Explanation = "Text"
        pcl_cLevelChange = 0
      Case PCL_JOB_UEL              '"%-"
        pcl_MachineCode = "JOB_UEL"
        pcl_Explanation = "Universal Exit Language"
        pcl_cLevelChange = 0
      Case PCL_JOB_AplTalkCfg       '"+"
        pcl_MachineCode = "JOB_AplTalkCfg"
        pcl_Explanation = "AppleTalk Configuration"
        pcl_cLevelChange = 0
      ' Each branch only describes a command. Nothing in this routine acts on a printer or changes
      ' module state, so repeated calls with the same code always return the same three values.
      Case PCL_JOB_PrnReset         '"E"
        pcl_MachineCode = "JOB_Reset"
        pcl_Explanation = "Printer Reset"
        pcl_cLevelChange = 0
      Case PCL_JOB_FunctsON         '"Y"
        pcl_MachineCode = "JOB_FunctsON"
        pcl_Explanation = "Display Functions - ON"
        pcl_cLevelChange = 0
      Case PCL_JOB_FunctsOFF        '"Z"
        pcl_MachineCode = "JOB_FunctsOFF"
        pcl_Explanation = "Display Functions - OFF"
        pcl_cLevelChange = 0
      Case PCL_JOB_TextWrap         '"s#W"
        ' The label uses the FONT_ prefix although the constant belongs to the JOB family. Labels
        ' are literal strings written per branch, not derived from constant names, so renaming
        ' either side never updates the other.
        pcl_MachineCode = "FONT_Wrap"
        pcl_Explanation = "Text Wrapping"
        pcl_cLevelChange = 0
      ' No numeric parameter is parsed here. The caller must pass the code in exactly the form the
      ' constant holds, or it falls through to the unknown branch.
      Case PCL_JOB_NumCopies        '"&l#X"
        pcl_MachineCode = "JOB_NumCopies"
        pcl_Explanation = "Number of Copies"
        pcl_cLevelChange = 0
      Case PCL_JOB_SimDuplex        '"&l#S"
        pcl_MachineCode = "JOB_SimDuplex"
        pcl_Explanation = "Simplex / Duplex"
        pcl_cLevelChange = 0
      Case PCL_JOB_OffsetLE         '"&l#U"
        pcl_MachineCode = "JOB_OffsetLE"
        pcl_Explanation = "Long-Edge Offset Registration"
        pcl_cLevelChange = 0
      Case PCL_JOB_OffsetSE         '"&l#Z"
        pcl_MachineCode = "JOB_OffsetSE"
        pcl_Explanation = "Short-Edge Offset Registration"
        pcl_cLevelChange = 0
      Case PCL_JOB_SelSide          '"&l#V"
        pcl_MachineCode = "JOB_SelSide"
        pcl_Explanation = "Paper Side Selection"
        pcl_cLevelChange = 0
      Case PCL_JOB_Separation       '"&l#Q"
        pcl_MachineCode = "JOB_Sep"
        ' The description itself records that this command is ignored. The branch still returns an
        ' ordinary label, so the text is the only sign that sets it apart from other commands.
        pcl_Explanation = "Job Separation (ignored)"
        pcl_cLevelChange = 0
      Case PCL_JOB_OutBin           '"&l#G"
        pcl_MachineCode = "JOB_OutBin"
        pcl_Explanation = "Output Bin"
        pcl_cLevelChange = 0
      Case PCL_JOB_Resolution       '"&u#D"
        pcl_MachineCode = "JOB_Res"
        pcl_Explanation = "Units Per Inch"
        pcl_cLevelChange = 0
      Case PCL_JOB_MechQual         '"*o#M"
        pcl_MachineCode = "JOB_MechQual"
        pcl_Explanation = "Mechanical Print Quality"
        pcl_cLevelChange = 0
      Case PCL_JOB_DriverCfg        '"*o#D"
        pcl_MachineCode = "JOB_DriverCfg"
        pcl_Explanation = "Driver Configuration"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      '   PAGE STETTINGS
      '----------------------------------------------------------------------------------
      Case PCL_PAGE_PaperSize       '"&l#A"
        ' Every page-setting label in this group starts with PAGE_, so the family can be read from
        ' the label text before its first underscore.
        pcl_MachineCode = "PAGE_PaperSz"
        pcl_Explanation = "Paper Size"
        pcl_cLevelChange = 0
      Case PCL_PAGE_PageLen         '"&l#P"
        pcl_MachineCode = "PAGE_Length"
        pcl_Explanation = "Page Length"
        pcl_cLevelChange = 0
      Case PCL_PAGE_PaperSrc        '"&l#H"
        pcl_MachineCode = "PAGE_PaperSrc"
        pcl_Explanation = "Paper Source"
        pcl_cLevelChange = 0
      Case PCL_PAGE_Orient          '"&l#O"
        pcl_MachineCode = "PAGE_Orient"
        pcl_Explanation = "Page Orientation"
        pcl_cLevelChange = 0
      Case PCL_PAGE_PrintDir        '"&a#P"
        pcl_MachineCode = "PAGE_PrintDir"
        pcl_Explanation = "Print Direction"
        pcl_cLevelChange = 0
      Case PCL_PAGE_CharDir         '"*p#T"
        pcl_MachineCode = "PAGE_CharDir"
        pcl_Explanation = "Character Direction"
        pcl_cLevelChange = 0
      Case PCL_PAGE_TxtParse        '"&k#W"
        pcl_MachineCode = "PAGE_TxtParse"
        pcl_Explanation = "Text Parsing Method"
        pcl_cLevelChange = 0
      Case PCL_PAGE_MrgnLeft        '"&a#L"
        pcl_MachineCode = "PAGE_MrgnLEFT"
        pcl_Explanation = "Margin-Left"
        pcl_cLevelChange = 0
      Case PCL_PAGE_MrgnRight       '"&a#M"
        pcl_MachineCode = "PAGE_MrgnRIGHT"
        pcl_Explanation = "Margin-Right"
        pcl_cLevelChange = 0
      Case PCL_PAGE_MrgnTop         '"&l#E"
        pcl_MachineCode = "PAGE_MrgnTOP"
        pcl_Explanation = "Margin-Top"
        pcl_cLevelChange = 0
      Case PCL_PAGE_MrgnClear       '"9"
        pcl_MachineCode = "PAGE_MrgnCLEAR"
        pcl_Explanation = "Clear Margins"
        pcl_cLevelChange = 0
      ' The horizontal and vertical motion index branches are separate. Their labels differ only
      ' in the H or V after PAGE_.
      Case PCL_PAGE_HMindex         '"&k#H"
        pcl_MachineCode = "PAGE_HMIndex"
        pcl_Explanation = "Horizontal Motion Index"
        pcl_cLevelChange = 0
      Case PCL_PAGE_VMindex         '"&l#C"
        pcl_MachineCode = "PAGE_VMIndex"
        pcl_Explanation = "Vertical Motion Index"
        pcl_cLevelChange = 0
      Case PCL_PAGE_LnPerInch       '"&l#D"
        pcl_MachineCode = "PAGE_LnsPrInch"
        pcl_Explanation = "Lines Per Inch"
        pcl_cLevelChange = 0
      Case PCL_PAGE_TxtLength       '"&l#F"
        pcl_MachineCode = "PAGE_TxtLen"
        pcl_Explanation = "Text Length"
        pcl_cLevelChange = 0
      Case PCL_PAGE_PerfSkip        '"&l#L"
        pcl_MachineCode = "PAGE_PerfSkip"
        pcl_Explanation = "Perforation Skip"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      ' C) "pclFieldCode" CURSOR COMMANDS
      '----------------------------------------------------------------------------------
      Case PCL_CUR_Vpos_R           '"&a#R"
        ' Each axis has three cursor-position branches, one per unit. The unit letters in
        ' parentheses (R, D and DP for vertical; C, D and DP for horizontal) are part of the
        ' label, so these labels contain spaces and parentheses and are not valid identifiers.
        pcl_MachineCode = "CUR_Vpos (R)"
        pcl_Explanation = "Vertical Position (rows)"
        pcl_cLevelChange = 0
      Case PCL_CUR_Vpos_D           '"*p#Y"
        pcl_MachineCode = "CUR_Vpos (D)"
        pcl_Explanation = "Vertical Position (dots)"
        pcl_cLevelChange = 0
      Case PCL_CUR_Vpos_DP          '"&a#V"
        pcl_MachineCode = "CUR_Vpos (DP)"
        pcl_Explanation = "Vertical Position (deci-points)"
        pcl_cLevelChange = 0
      Case PCL_CUR_Hpos_C           '"&a#C"
        pcl_MachineCode = "CUR_Hpos (C)"
        pcl_Explanation = "Horizontal Position (columns)"
        pcl_cLevelChange = 0
      Case PCL_CUR_Hpos_D           '"*p#X"
        pcl_MachineCode = "CUR_Hpos (D)"
        pcl_Explanation = "Horizontal Position (dots)"
        pcl_cLevelChange = 0
      Case PCL_CUR_Hpos_DP          '"&a#H"
        pcl_MachineCode = "CUR_Hpos (DP)"
        pcl_Explanation = "Horizontal Position (deci-points)"
        pcl_cLevelChange = 0
      Case PCL_CUR_HalfLnFd
        pcl_MachineCode = "CUR_HalfLnFd"
        pcl_Explanation = "Half Line Feed"
        pcl_cLevelChange = 0
      Case PCL_CUR_LineTerm         '"&k#G"
        pcl_MachineCode = "CUR_LineTerm"
        pcl_Explanation = "Line Termination"
        pcl_cLevelChange = 0
      Case PCL_CUR_PushPopXY        '"&f#S"
        pcl_MachineCode = "CUR_PushPopXY"
        pcl_Explanation = "Push/Pop Position"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      '   D) COLOR CONTROL COMMANDS
      '----------------------------------------------------------------------------------
      Case "Esc*p#P"
        pcl_MachineCode = "PCL_PAL_PushPop"
        pcl_Explanation = "Push/Pop Palette"
        pcl_cLevelChange = 0
      Case PCL_CLR_ConfigImg        '"&u#A"
        ' Color labels repeat the full PCL_CLR_ constant name, unlike most other groups, whose
        ' labels drop the PCL_ prefix. The palette push/pop and download-group labels also keep
        ' the PCL_ prefix.
        pcl_MachineCode = "PCL_CLR_ConfigImg"
        pcl_Explanation = "Color Config"
        pcl_cLevelChange = 0
      Case PCL_CLR_MonoMode         '"*p#F"
        pcl_MachineCode = "PCL_CLR_MonoMode"
        pcl_Explanation = "Mono Mode"
        pcl_cLevelChange = 0
      Case PCL_CLR_PalSelect        '"*v#I"
        pcl_MachineCode = "PCL_CLR_PalSelect"
        pcl_Explanation = "Palette Select"
        pcl_cLevelChange = 0
      Case PCL_CLR_PalControl       '"*v#U"
        pcl_MachineCode = "PCL_CLR_PalControl"
        pcl_Explanation = "Palette Control"
        pcl_cLevelChange = 0
      Case PCL_CLR_PalCtrlID        '"*v#W"
        pcl_MachineCode = "PCL_CLR_PalCtrlID"
        pcl_Explanation = "Palette Control ID"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      '   CUSTOM DOWNLOAD SETTING OF USER-DEFINED SCREEN FONTS for D/L
      '----------------------------------------------------------------------------------
      Case PCL_UDSS_CharData        '"*c#W"   '*** PCL_Symbol_Char_Data
        pcl_MachineCode = "PCL_UDSS_CharData"
        ' The # in this description is literal text. The routine never substitutes the command's
        ' numeric value into it, so filling in the byte count is left to the caller.
        pcl_Explanation = "Download Character of # Bytes..."
        pcl_cLevelChange = 0
      Case PCL_UDSS_CharCode        '"*c#E"   '*** PCL_Symbol_Set_ID_Code
        pcl_MachineCode = "PCL_UDSS_CharCode"
        pcl_Explanation = "ASCII Code # Decimal"
        pcl_cLevelChange = 0
      Case PCL_UDSS_Descript        '"*c#D"   '*** PCL_User__define  font_Descriptor
        pcl_MachineCode = "PCL_UDSS_Descript"
        pcl_Explanation = "Create Font Header of # Bytes"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      '   E) PCL FONT SELECTION COMMANDS
      '----------------------------------------------------------------------------------
      Case PCL_FONT_SblSetP         '"(##K"  (value of last char not param)
        ' Primary and secondary font commands come in pairs. Their labels differ only by the (P)
        ' or (S) suffix, and their descriptions end in (primary) or (secondary). Adding one member
        ' of a pair without the other breaks that symmetry.
        pcl_MachineCode = "FONT_SblSet (P)"
        pcl_Explanation = "Font Symbol Set (primary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_SblSetS         '")##K"   (value of last char not param)
        pcl_MachineCode = "FONT_SblSet (S)"
        pcl_Explanation = "Font Symbol Set (secondary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_SpacingP        '"(s#P"
        pcl_MachineCode = "FONT_Spacing (P)"
        pcl_Explanation = "Font Spacing (primary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_SpacingS        '")s#P"
        pcl_MachineCode = "FONT_Spacing (S)"
        pcl_Explanation = "Font Spacing (secondary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_PitchP          '"(s#H"
        pcl_MachineCode = "FONT_Pitch (P)"
        pcl_Explanation = "Font Pitch (primary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_PitchS          '")s#H"
        pcl_MachineCode = "FONT_Pitch (S)"
        pcl_Explanation = "Font Pitch (secondary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_PtSizeP         '"(s#V"
        pcl_MachineCode = "FONT_PtSize (P)"
        pcl_Explanation = "Font Point Size (primary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_PtSizeS         '")s#V"
        pcl_MachineCode = "FONT_PtSize (S)"
        pcl_Explanation = "Font Point Size (secondary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_StyleP          '"(s#S"
        pcl_MachineCode = "FONT_Style (P)"
        pcl_Explanation = "Font Style (primary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_StyleS          '")s#S"
        pcl_MachineCode = "FONT_Style (S)"
        pcl_Explanation = "Font Style (secondary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_WeightP         '"(s#B"
        pcl_MachineCode = "FONT_Weight (P)"
        pcl_Explanation = "Font Weight (primary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_WeightS         '")s#B"
        pcl_MachineCode = "FONT_Weight (S)"
        pcl_Explanation = "Font Weight (secondary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_TypeFaceP       '"(s#T"
        pcl_MachineCode = "FONT_Face (P)"
        pcl_Explanation = "Font TypeFace (primary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_TypeFaceS       '")s#T"
        pcl_MachineCode = "FONT_Face (S)"
        pcl_Explanation = "Font TypeFace (secondary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_SelIDP          '"(#X"
        pcl_MachineCode = "FONT_ID (P)"
        pcl_Explanation = "Select Font by ID (primary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_SelIDS          '")#X"
        pcl_MachineCode = "FONT_ID (S)"
        pcl_Explanation = "Select Font by ID (secondary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_SelDefP         '"(#@"
        pcl_MachineCode = "FONT_Dflt (P)"
        pcl_Explanation = "Select Default Font (primary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_SelDefS         '")#@"
        pcl_MachineCode = "FONT_Dflt (S)"
        pcl_Explanation = "Select Default Font (secondary)"
        pcl_cLevelChange = 0
      Case PCL_FONT_TranData        '"#W"
        pcl_MachineCode = "TRAN"
        pcl_Explanation = "Transparent Data (Text)"
        pcl_cLevelChange = 0
      ' Underline on and off are separate branches with separate constants. The routine inspects
      ' no parameter value to choose between them; the match alone decides.
      Case PCL_FONT_ULenable        '"&d0D"
        pcl_MachineCode = "FONT_ULon"
        pcl_Explanation = "Enable Underline"
        pcl_cLevelChange = 0
      Case PCL_FONT_ULdisable       '"&#@"
        pcl_MachineCode = "FONT_ULoff"
        pcl_Explanation = "Disable Underline"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      '   F) FONT MANAGEMENT COMMANDS
      '----------------------------------------------------------------------------------
      Case PCL_FMAN_FontID          '"*c#F"
        pcl_MachineCode = "FMAN_FontID"
        pcl_Explanation = "Set Font ID"
        pcl_cLevelChange = 0
      Case PCL_FMAN_FontCtrl
        pcl_MachineCode = "FMAN_Ctrl"
        pcl_Explanation = "Font Control"
        pcl_cLevelChange = 0
      Case PCL_FMAN_FontStrID       '"("
        pcl_MachineCode = "FMAN_AlphaID"
        pcl_Explanation = "Set Alphanumeric ID"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      '   G) MACRO COMMANDS
      '----------------------------------------------------------------------------------
      Case PCL_MACRO_MacID          '"*f#Y"
        pcl_MachineCode = "MACRO_ID"
        pcl_Explanation = "Set Macro ID"
        pcl_cLevelChange = 0
      Case PCL_MACRO_MacCtrl        '"*f#X"
        pcl_MachineCode = "MACRO_Ctrl"
        pcl_Explanation = "Macro Control"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      '   H) PATTERN COMMANDS
      '----------------------------------------------------------------------------------
      Case PCL_PMOD_TransSrc        '"&l#T"
        ' Source and pattern transparency are separate branches. They share the PMOD_ label prefix
        ' with the pattern type and logical operation branches below.
        pcl_MachineCode = "PMOD_TransSrc"
        pcl_Explanation = "Source Transparency Mode"
        pcl_cLevelChange = 0
      Case PCL_PMOD_TransPtrn       '"*v#N"
        pcl_MachineCode = "PMOD_TransPtrn"
        pcl_Explanation = "Pattern Transparency Mode"
        pcl_cLevelChange = 0
      Case PCL_PMOD_PtrnType        '"*v##T"
        pcl_MachineCode = "PMOD_PtrnType"
        pcl_Explanation = "Pattern Type"
        pcl_cLevelChange = 0
      ' Like the palette push/pop branch, this one matches a literal string rather than a
      ' constant, so only input with exactly this text reaches it.
      Case "Esc*l#O"
        pcl_MachineCode = "PMOD_LogicalOp"
        pcl_Explanation = "Logical Raster Operation"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      '   I) RECTANGLE COMMANDS
      '----------------------------------------------------------------------------------
      Case PCL_RECT_Width_DP
        pcl_MachineCode = "RECT_Width (D)"
        pcl_Explanation = "Rectangle Width (dots)"
        pcl_cLevelChange = 0
      Case PCL_RECT_Width_D         '"*c#H"
        pcl_MachineCode = "RECT_Width (DP)"
        pcl_Explanation = "Rectangle Width (deci-points)"
        pcl_cLevelChange = 0
      Case PCL_RECT_Height_DP
        pcl_MachineCode = "RECT_Height (D)"
        pcl_Explanation = "Rectangle Height (dots)"
        pcl_cLevelChange = 0
      Case PCL_RECT_Height_D        '"*c#V"
        pcl_MachineCode = "RECT_Height (DP)"
        pcl_Explanation = "Rectangle Height (deci-points)"
        pcl_cLevelChange = 0
      Case PCL_RECT_PtrnOrigin      '"*l#R"
        pcl_MachineCode = "RECT_PtrnOrigin"
        pcl_Explanation = "Pattern Origin / Rotation"
        pcl_cLevelChange = 0
      Case PCL_RECT_PtrnSelect      '"*c#G"
        pcl_MachineCode = "RECT_SelFill"
        pcl_Explanation = "Select Fill Pattern"
        pcl_cLevelChange = 0
      Case PCL_RECT_Fill            '"*c#P"
        pcl_MachineCode = "RECT_Fill"
        pcl_Explanation = "Fill Rectangular Area"
        pcl_cLevelChange = 0
      Case PCL_RECT_PtrnDefine
        pcl_MachineCode = "RECT_PtrnDef"
        pcl_Explanation = "Define Pattern"
        pcl_cLevelChange = 0
      Case PCL_RECT_PtrnCtrl        '"*c#Q"
        pcl_MachineCode = "RECT_PtrnCtrl"
        pcl_Explanation = "Pattern Control"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      '   J) RASTER GRAPHICS COMMANDS
      '----------------------------------------------------------------------------------
      Case PCL_RAS_Resolution       '"*t#R"
        pcl_MachineCode = "RAS_Resolution"
        pcl_Explanation = "Resolution (dots per inch)"
        pcl_cLevelChange = 0
      Case PCL_RAS_PresMode         '"*r#F"
        pcl_MachineCode = "RAS_PresMode"
        pcl_Explanation = "Presentation Mode"
        pcl_cLevelChange = 0
      Case PCL_RAS_SrcWidth         '"*r#S"
        pcl_MachineCode = "RAS_SrcWidth"
        pcl_Explanation = "Source Width"
        pcl_cLevelChange = 0
      Case PCL_RAS_SrcHeight        '"*r#T"
        pcl_MachineCode = "RAS_SrcHeight"
        pcl_Explanation = "Source Height"
        pcl_cLevelChange = 0
      Case PCL_RAS_DestWidth        '"*t#W"
        pcl_MachineCode = "RAS_DestWidth"
        pcl_Explanation = "Destination Width"
        pcl_cLevelChange = 0
      Case PCL_RAS_DestHeight       '"*t#H"
        pcl_MachineCode = "RAS_DestHeight"
        pcl_Explanation = "Destination Height"
        pcl_cLevelChange = 0
      Case PCL_RAS_ColorScale       '"*r#U"
        pcl_MachineCode = "RAS_ColorScale"
        pcl_Explanation = "Color Scale"
        pcl_cLevelChange = 0
      ' Start and end raster branches only name the commands. This routine keeps no record of
      ' whether raster mode is active, so matching starts with ends is left to the caller.
      Case PCL_RAS_Start            '"*r#A"
        pcl_MachineCode = "RAS_Start"
        pcl_Explanation = "Start Raster Graphics"
        pcl_cLevelChange = 0
      Case PCL_RAS_Yoffset          '"*b#Y"
        pcl_MachineCode = "RAS_Yoffset"
        pcl_Explanation = "Y Offset"
        pcl_cLevelChange = 0
      Case PCL_RAS_CompMethod       '"*b#M"
        pcl_MachineCode = "RAS_CompMethod"
        pcl_Explanation = "Compression Method"
        pcl_cLevelChange = 0
      Case PCL_RAS_TransPlane       '"*b#V"
        pcl_MachineCode = "RAS_XferPlane"
        pcl_Explanation = "Transfer Data by Plane"
        pcl_cLevelChange = 0
      Case PCL_RAS_TransRow         '"*b#W"
        pcl_MachineCode = "RAS_XferRow"
        pcl_Explanation = "Transfer Data by Row"
        pcl_cLevelChange = 0
      ' Two end-raster branches exist, told apart by the (1) or (2) in the label and by the
      ' printer generation in the description. If their constants were ever equal, only End (1)
      ' would be returned, under the first-match rule.
      Case PCL_RAS_End1             '"*r#B"
        pcl_MachineCode = "RAS_End (1)"
        pcl_Explanation = "End Raster Graphics (LJ-III and newer)"
        pcl_cLevelChange = 0
      Case PCL_RAS_End2             '"*rC"
        pcl_MachineCode = "RAS_End (2)"
        pcl_Explanation = "End Raster Graphics (LJ-IIISi and newer)"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      '   K) STATUS READBACK COMMANDS
      '----------------------------------------------------------------------------------
      Case PCL_STAT_SetLocType      '"&s#T"
        ' Status readback labels use the STATUS_ prefix rather than the STAT_ of their constants.
        pcl_MachineCode = "STATUS_SetLocType"
        pcl_Explanation = "Set Location Type"
        pcl_cLevelChange = 0
      Case PCL_STAT_SetLocUnit      '"&s#U"
        pcl_MachineCode = "STATUS_SetLocUnit"
        pcl_Explanation = "Set Location Unit"
        pcl_cLevelChange = 0
      Case PCL_STAT_InqEntity       '"&s#I"
        pcl_MachineCode = "STATUS_InqEntity"
        pcl_Explanation = "Enquire Entity"
        pcl_cLevelChange = 0
      Case PCL_STAT_Freespace       '"*s#I"
        pcl_MachineCode = "STATUS_Space"
        pcl_Explanation = "Return Free Space"
        pcl_cLevelChange = 0
      Case PCL_STAT_FlushPages      '"*s#Z"
        pcl_MachineCode = "STATUS_Flush"
        pcl_Explanation = "Flush Pages"
        pcl_cLevelChange = 0
      Case PCL_STAT_Echo            '"*s#E"
        pcl_MachineCode = "STATUS_Echo"
        pcl_Explanation = "Echo"
        pcl_cLevelChange = 0

      '----------------------------------------------------------------------------------
      '   L) ULTRA-LARGE CHARACTER DEFINITION and CREATION COMMANDS
      '----------------------------------------------------------------------------------
      Case PCL_FRAME_HorzSize
        ' In this group each label is the constant name minus its PCL_ prefix, so labels and
        ' constants line up one to one.
        pcl_MachineCode = "FRAME_HorzSize"
        pcl_Explanation = "Horizontal Size of Frame"
        pcl_cLevelChange = 0
      Case PCL_FRAME_VertSize
        pcl_MachineCode = "FRAME_VertSize"
        pcl_Explanation = "Vertical Size of Frame"
        pcl_cLevelChange = 0
      Case PCL_FRAME_SetAnchor
        pcl_MachineCode = "FRAME_SetAnchor"
        pcl_Explanation = "Set Anchor Position"
        pcl_cLevelChange = 0
      Case PCL_FRAME_GL2sizeH
        pcl_MachineCode = "FRAME_GL2sizeH"
        pcl_Explanation = "Horizontal Size of HP-GL/2 Drawing"
        pcl_cLevelChange = 0
      Case PCL_FRAME_GL2sizeV
        pcl_MachineCode = "FRAME_GL2sizeV"
        pcl_Explanation = "Vertical Size of HP-GL/2 Drawing"
        pcl_cLevelChange = 0
      ' Entering HP-GL/2 and entering PCL are independent branches with no shared state. The third
      ' output stays zero for both, as in every other branch, so no mode nesting is reported
      ' through it.
      Case PCL_FRAME_EnterGL2
        pcl_MachineCode = "FRAME_EnterGL2"
        pcl_Explanation = "Enter HP-GL/2 Mode"
        pcl_cLevelChange = 0
      Case PCL_FRAME_EnterPCL       '"*c#L"
        pcl_MachineCode = "FRAME_EnterPCL"
        pcl_Explanation = "Enter PCL Mode"
        pcl_cLevelChange = 0

      'Extended Fonts
      Case PCL_CLR_ForeColor        '"*v#S" 'defines Foreground Color by index in palette
        ' Although it follows the Extended Fonts heading, this branch labels itself
        ' CLR_IndexInPalette, so callers see it as a color command.
        pcl_MachineCode = "CLR_IndexInPalette"
        pcl_Explanation = "Foreground Color index in palette"
        pcl_cLevelChange = 0
      Case PCL_CLR_Simple           '"p#S" 'defines foreground color for extended fonts with simple palette (0=black, 1 for anything other than zero)
        pcl_MachineCode = "PAL_Simple"
        pcl_Explanation = "Simple Palette"
        pcl_cLevelChange = 0

      ' This is the fallback for any code that no Case matched. The label becomes the raw input
      ' code instead of the value cleared at the top, and the description marks the code as
      ' unknown. For example, a code equal to none of the constants above comes back unchanged as
      ' the label, with Unknown Command as the description and zero as the third output.
      Case Else
        pcl_MachineCode = pclFieldCode
        pcl_Explanation = "Unknown Command"
        pcl_cLevelChange = 0
    End Select
  End Sub

End Module
