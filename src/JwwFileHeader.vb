''' <summary>
''' Holds the header settings of a drawing file as public fields: layer states and names, screen and
''' print pens, line types, text presets and print and view options. It fills them with defaults,
''' loads them from an open file and turns the layer table into drawing layers. The constructor runs
''' Initialize, which allocates every array and then calls ResetHeader and ResetLayer, so the
''' defaults sit in fixed-size arrays before any read. Reading takes two calls in order on the same
''' file number. ReadHeader1 checks the "JwwData." signature and stores the version and memo.
''' ReadHeader2 continues from that file position and uses the stored version to decide whether the
''' extended pen and line-type tables are present. SetLayerName then walks the 16 by 16 group and
''' layer states and passes each prefixed name, with its off and locked flags, to
''' Utility.CreateZLayer.
''' </summary>
Public Class JwwFileHeader
    ''' <summary>
    ''' ResetHeader sets this to the same eight characters that ReadHeader1 checks, but ReadHeader1
    ''' compares against its own literal and never reads this field.
    ''' </summary>
    Public m_strJwwFile As String
    ''' <summary>
    ''' ReadHeader1 stores the version from the file here, and ReadHeader2 reads it back to decide
    ''' whether the extended tables follow. The default 600 is at least 420, so a header left at its
    ''' defaults counts as having those tables.
    ''' </summary>
    Public m_iVerNo As Integer
    Public m_strMemo As String

    Public m_iDrawingSize As Integer
    ''' <summary>
    ''' The five values are read together, between m_iDummy(13) and m_iDummy(14), so they must stay
    ''' adjacent in ReadHeader2.
    ''' </summary>
    Public m_iDimension1 As Integer
    Public m_iDimension2 As Integer
    Public m_iDimension3 As Integer
    Public m_iDimension4 As Integer
    Public m_iDimension5 As Integer

    ''' <summary>
    ''' ReadHeader2 reads this second, just after m_iDrawingSize. ResetLayer, not ResetHeader, sets
    ''' its default of 0.
    ''' </summary>
    Public m_iWriteGroupLay As Integer
    ''' <summary>
    ''' Holds one state per group, for 16 groups. SetLayerName ANDs it with each layer state of that
    ''' group to choose the off and locked flags.
    ''' </summary>
    Public m_iGroupLay() As Integer
    Public m_iWriteLay() As Integer
    Public m_dScale() As Double
    Public m_iGroupLayProtect() As Integer
    ''' <summary>
    ''' Indexed as (group, layer), both 0 to 15. It is read in the same group-major order in which
    ''' SetLayerName walks it.
    ''' </summary>
    Public m_iLay(,) As Integer
    Public m_iLayProtect(,) As Integer
    Public m_iMaxDrawWid As Integer
    Public m_dPrtGentenX As Double
    Public m_dPrtGentenY As Double
    Public m_dPrtMagnification As Double
    Public m_iPrtSet As Integer
    Public m_iScaleMode As Integer
    Public m_dScaleDisplayMin As Double
    Public m_dScaleDisplayIntervalX As Double
    Public m_dScaleDisplayIntervalY As Double
    Public m_dScaleBasePointX As Double
    Public m_dScaleBasePointY As Double
    ''' <summary>
    ''' Indexed as (group, layer). SetLayerName adds the hex indices in front of each name before it
    ''' creates the layer.
    ''' </summary>
    Public m_strLayName(,) As String
    Public m_strGroupLayName() As String
    Public m_dSunShadowLevel As Double
    Public m_dSunShadowLatitude As Double
    Public m_iSunShadow9_15JiFlg As Integer
    Public m_dKabeSunShadowLevel As Double
    Public m_dSkyFactorLevel As Double
    Public m_dSkyFactorArcR As Double
    Public m_iMMValley3D As Integer
    Public m_dScalingFactor As Double
    Public m_dDPStartX As Double
    Public m_dDPStartY As Double
    Public m_dRangeMagnification As Double
    Public m_dDPRangeStartX As Double
    Public m_dDPRangeStartY As Double
    ''' <summary>
    ''' The zoom-jump arrays have nine slots, but ResetHeader and ReadHeader2 only use slots 1 to 8.
    ''' Slot 0 keeps the zero it gets when Initialize allocates the array.
    ''' </summary>
    Public m_dZoomJumpMagnification() As Double
    Public m_dDPZoomJumpStartX() As Double
    Public m_dblDPZoomJumpStartY() As Double
    Public m_iZoomJumpGroupLay() As Integer
    Public m_dTextBG As Double
    Public m_iTextBG As Integer
    Public m_dMultiLineInterval() As Double
    Public m_dBothsidesMultiLineTomeDe As Double
    ''' <summary>
    ''' The pen arrays have 357 slots. The code shown uses 0 to 9 and 100 to 356, and never writes
    ''' 10 to 99.
    ''' </summary>
    Public m_iPenColor() As Integer
    Public m_iPenWidth() As Integer
    ''' <summary>
    ''' Has 257 slots that pair with print pens 100 to 356 at an offset of 100. ReadHeader2 reads
    ''' name i - 100 in the same record as m_iPrtPenColor(i).
    ''' </summary>
    Public m_strUDColorName() As String
    Public m_iPrtPenColor() As Integer
    Public m_iPrtPenWidth() As Integer
    Public m_dPrtSolidDotRadius() As Double
    ''' <summary>
    ''' The line-type arrays have 63 slots, filled in the ranges 2 to 9, 11 to 15, 16 to 19 and 30
    ''' to 62. Slots 0, 1, 10 and 20 to 29 are never written here.
    ''' </summary>
    Public m_iLineType() As Integer
    Public m_iSpecialLineUintDot() As Integer
    Public m_iSpecialLinePich() As Integer
    Public m_iPrtSpecialLinePich() As Integer
    ''' <summary>
    ''' Has 20 slots, but only 11 to 15 are set or read.
    ''' </summary>
    Public m_iRandomLineWide() As Integer
    Public m_iPrtRandomLineWide() As Integer
    Public m_strUDLineTypeName() As String
    Public m_iUDLineTypeSegment() As Integer
    ''' <summary>
    ''' Indexed as (line type 0 to 32, step 1 to 10). Column 0 is never written.
    ''' </summary>
    Public m_dUDLineTypePitch(,) As Double
    Public m_iDrawScreenSolidDot As Integer
    Public m_iDrawPrtSolidDot As Integer
    Public m_iBitMapFirstDraw As Integer
    Public m_iReverseDraw As Integer
    Public m_iReverseSearch As Integer
    Public m_iColorPrint As Integer
    Public m_iLayOrderPrint As Integer
    Public m_iColorOrderPrint As Integer
    Public m_iPrtContinue As Integer
    Public m_iPrtCommonGray As Integer
    Public m_iPrtDispOnlyNonDraw As Integer
    Public m_iDrawTime As Integer
    Public m_iEyeInit As Integer
    Public m_iEye_H_Position_1 As Integer
    Public m_iEye_H_Position_2 As Integer
    Public m_iEye_H_Position_3 As Integer
    Public m_dEye_Z_Position_1 As Double
    Public m_dEye_Y_Position_1 As Double
    Public m_dblEye_Z_Position_2 As Double
    Public m_dblEye_Y_Position_2 As Double
    Public m_dEye_V_Position_3 As Double
    Public m_dLineLengthDimension As Double
    Public m_dBoxDimensionX As Double
    Public m_dBoxDimensionY As Double
    Public m_dCircleRadiusDimension As Double
    Public m_iOptionalColor As Integer
    Public m_iSolidColor As Integer
    ''' <summary>
    ''' The text presets use slots 1 to 10, and slot 0 stays unused.
    ''' </summary>
    Public m_dTextX() As Double
    Public m_dTextY() As Double
    Public m_dTextInterval1_10() As Double
    Public m_iTextColor1_10() As Integer
    Public m_dTextSizeX As Double
    Public m_dTextSizeY As Double
    Public m_dTextInterval As Double
    Public m_iTextColor As Integer
    Public m_iTextType As Integer
    Public m_dTextPosiBetweenLines As Double
    Public m_dTextNumber As Double
    Public m_iTextShiftPositionOn As Integer
    Public m_dTextShiftPositionX() As Double
    Public m_dTextShiftPositionY() As Double
    ''' <summary>
    ''' These placeholders keep the read sequence aligned. ReadHeader2 fills m_iDummy 0 to 13, then
    ''' 14 after the dimensions, then 15 among the m_dDummy reads.
    ''' </summary>
    Public m_iDummy() As Integer
    Public m_dDummy() As Double

    ''' <summary>
    ''' A new header is therefore always allocated and already holds default header and layer
    ''' values.
    ''' </summary>
    Public Sub New()
        Call Initialize()
    End Sub

    ''' <summary>
    ''' VB array bounds are inclusive, so New Integer(15) gives 16 slots (0 to 15) and New
    ''' Double(32, 10) gives 33 by 11. Calling this again replaces every array and discards anything
    ''' read earlier.
    ''' </summary>
    Public Sub Initialize()
        m_iGroupLay = New Integer(15) {}
        m_iWriteLay = New Integer(15) {}
        m_dScale = New Double(15) {}
        m_iGroupLayProtect = New Integer(15) {}
        m_iLay = New Integer(15, 15) {}
        m_iLayProtect = New Integer(15, 15) {}
        m_strLayName = New String(15, 15) {}
        m_strGroupLayName = New String(15) {}
        m_dZoomJumpMagnification = New Double(8) {}
        m_dDPZoomJumpStartX = New Double(8) {}
        m_dblDPZoomJumpStartY = New Double(8) {}
        m_iZoomJumpGroupLay = New Integer(8) {}
        m_dMultiLineInterval = New Double(9) {}
        m_iPenColor = New Integer(356) {}
        m_iPenWidth = New Integer(356) {}
        m_strUDColorName = New String(256) {}
        m_iPrtPenColor = New Integer(356) {}
        m_iPrtPenWidth = New Integer(356) {}
        m_dPrtSolidDotRadius = New Double(356) {}
        m_iLineType = New Integer(62) {}
        m_iSpecialLineUintDot = New Integer(62) {}
        m_iSpecialLinePich = New Integer(62) {}
        m_iPrtSpecialLinePich = New Integer(62) {}
        m_iRandomLineWide = New Integer(19) {}
        m_iPrtRandomLineWide = New Integer(19) {}
        m_strUDLineTypeName = New String(32) {}
        m_iUDLineTypeSegment = New Integer(32) {}
        m_dUDLineTypePitch = New Double(32, 10) {}
        m_dTextX = New Double(10) {}
        m_dTextY = New Double(10) {}
        m_dTextInterval1_10 = New Double(10) {}
        m_iTextColor1_10 = New Integer(10) {}
        m_dTextShiftPositionX = New Double(2) {}
        m_dTextShiftPositionY = New Double(2) {}
        m_iDummy = New Integer(15) {}
        m_dDummy = New Double(4) {}

        ' This has to follow the allocations: ResetHeader and ResetLayer index straight into these
        ' arrays and would fail on arrays that were never created.
        Call ResetHeader()
        Call ResetLayer()
    End Sub

    ''' <summary>
    ''' Writes default values into the arrays that already exist, so Initialize must have run first.
    ''' It leaves the layer tables and m_iWriteGroupLay to ResetLayer. It also never writes several
    ''' slots, such as pens 10 to 99 and line types 0, 1, 10 and 20 to 29, so those keep whatever
    ''' they held before.
    ''' </summary>
    Public Sub ResetHeader()
        Dim i As Integer, j As Integer

        ' This is the same text that ReadHeader1 requires at the start of a file.
        m_strJwwFile = "JwwData."
        m_iVerNo = 600
        m_strMemo = ""

        'Header
        m_iDrawingSize = &H1
        m_iDimension1 = 2002111
        m_iDimension2 = 5
        m_iDimension3 = 50150030
        m_iDimension4 = 11000000
        m_iDimension5 = 4100

        m_iMaxDrawWid = 100
        m_dPrtGentenX = 0
        m_dPrtGentenY = 0
        m_dPrtMagnification = 1
        m_iPrtSet = 0
        m_iScaleMode = 0
        m_dScaleDisplayMin = 15
        m_dScaleDisplayIntervalX = 5
        m_dScaleDisplayIntervalY = 5
        m_dScaleBasePointX = 0
        m_dScaleBasePointY = 0
        m_dSunShadowLevel = 1.5
        m_dSunShadowLatitude = 36
        m_iSunShadow9_15JiFlg = 0
        m_dKabeSunShadowLevel = 0
        m_dSkyFactorLevel = 0
        m_dSkyFactorArcR = 50
        m_iMMValley3D = 0
        m_dScalingFactor = 1
        m_dDPStartX = 1
        m_dDPStartY = 0
        m_dRangeMagnification = 1
        m_dDPRangeStartX = 0
        m_dDPRangeStartY = 0
        ' Only slots 1 to 8 are reset, matching the range that ReadHeader2 reads.
        For i = 1 To 8
            m_dZoomJumpMagnification(i) = 1
            m_dDPZoomJumpStartX(i) = 0
            m_dblDPZoomJumpStartY(i) = 0
            m_iZoomJumpGroupLay(i) = -1
        Next
        m_dTextBG = 1
        m_iTextBG = 1
        ' Ten preset intervals rise from 100 to 5000: steps of 100 up to 500, then steps of 1000
        ' from 1000.
        m_dMultiLineInterval(0) = 100
        m_dMultiLineInterval(1) = 200
        m_dMultiLineInterval(2) = 300
        m_dMultiLineInterval(3) = 400
        m_dMultiLineInterval(4) = 500
        m_dMultiLineInterval(5) = 1000
        m_dMultiLineInterval(6) = 2000
        m_dMultiLineInterval(7) = 3000
        m_dMultiLineInterval(8) = 4000
        m_dMultiLineInterval(9) = 5000
        m_dBothsidesMultiLineTomeDe = 0

        ' Screen pens 0 to 9 get width 1 here, while the extended pens 100 to 356 get 18 in the
        ' loop below.
        For i = 0 To 9
            m_iPenWidth(i) = 1
        Next
        m_iPenColor(0) = &HFFFFFF
        m_iPenColor(1) = &HC0C000
        m_iPenColor(2) = &H0
        m_iPenColor(3) = &HC168
        m_iPenColor(4) = &HC0C0
        m_iPenColor(5) = &HC000C0
        m_iPenColor(6) = &HFF0000
        m_iPenColor(7) = &H808000
        m_iPenColor(8) = &H8000FF
        m_iPenColor(9) = &HC0C0C0

        For i = 100 To 356
            m_iPenWidth(i) = 18
        Next

        m_iPenColor(100) = &H0
        m_iPenColor(101) = &H0
        m_iPenColor(102) = &HFF
        m_iPenColor(103) = &HFF00
        m_iPenColor(104) = &HFF0000
        m_iPenColor(105) = &HFFFF
        m_iPenColor(106) = &HFF00FF
        m_iPenColor(107) = &HFFFF00
        m_iPenColor(108) = &HFFFFFF
        m_iPenColor(109) = &H8000C0
        m_iPenColor(110) = &H4080C0
        m_iPenColor(111) = &H80FF
        m_iPenColor(112) = &H80C080
        m_iPenColor(113) = &HFF8000
        m_iPenColor(114) = &HFF4080
        m_iPenColor(115) = &HC0C0C0
        m_iPenColor(116) = &H808080

        ' The order matters here. Slots 100 to 116 are set one by one, 117 to 132 share one value,
        ' and 133 to 356 are cleared. Moving a loop ahead of the single assignments would let it
        ' overwrite them.
        For i = 117 To 132
            m_iPenColor(i) = &HC0C0C0
        Next

        For i = 133 To 356
            m_iPenColor(i) = &H0
        Next

        ' For print pens 2 to 8 the width equals the pen number (pen 5 gets width 5). Pens 0, 1
        ' and 9 get width 1. The dot radius climbs from 0.2 to 0.5 and stays at 0.5 from pen 4 on.
        m_iPrtPenColor(0) = &HFFFFFF
        m_iPrtPenWidth(0) = 1
        m_dPrtSolidDotRadius(0) = 1
        m_iPrtPenColor(1) = &HFFFF00
        m_iPrtPenWidth(1) = 1
        m_dPrtSolidDotRadius(1) = 0.2
        m_iPrtPenColor(2) = &H0
        m_iPrtPenWidth(2) = 2
        m_dPrtSolidDotRadius(2) = 0.3
        m_iPrtPenColor(3) = &HFF00
        m_iPrtPenWidth(3) = 3
        m_dPrtSolidDotRadius(3) = 0.4
        m_iPrtPenColor(4) = &HFFFF
        m_iPrtPenWidth(4) = 4
        m_dPrtSolidDotRadius(4) = 0.5
        m_iPrtPenColor(5) = &HFF00FF
        m_iPrtPenWidth(5) = 5
        m_dPrtSolidDotRadius(5) = 0.5
        m_iPrtPenColor(6) = &HFF0000
        m_iPrtPenWidth(6) = 6
        m_dPrtSolidDotRadius(6) = 0.5
        m_iPrtPenColor(7) = &H808000
        m_iPrtPenWidth(7) = 7
        m_dPrtSolidDotRadius(7) = 0.5
        m_iPrtPenColor(8) = &HFF
        m_iPrtPenWidth(8) = 8
        m_dPrtSolidDotRadius(8) = 0.5
        m_iPrtPenColor(9) = &HC0C0C0
        m_iPrtPenWidth(9) = 1
        m_dPrtSolidDotRadius(9) = 1

        ' Name k pairs with pen k + 100 by the offset that ReadHeader2 uses, so pen 102 lines up
        ' with "red" at index 2. Index 0 and indices 17 to 256 stay empty.
        m_strUDColorName(0) = ""
        m_strUDColorName(1) = "black"
        m_strUDColorName(2) = "red"
        m_strUDColorName(3) = "green"
        m_strUDColorName(4) = "blue"
        m_strUDColorName(5) = "yellow"
        m_strUDColorName(6) = "magenta"
        m_strUDColorName(7) = "cyan"
        m_strUDColorName(8) = "white"
        m_strUDColorName(9) = "deeppink"
        m_strUDColorName(10) = "brown"
        m_strUDColorName(11) = "orange"
        m_strUDColorName(12) = "lightgreen"
        m_strUDColorName(13) = "lightblue"
        m_strUDColorName(14) = "lavender"
        m_strUDColorName(15) = "lightgray"
        m_strUDColorName(16) = "darkgray"

        For i = 17 To 256
            m_strUDColorName(i) = ""
        Next

        ' Every extended print pen gets the same width (18) and dot radius (0.18) before its
        ' colour is set below.
        For i = 100 To 356
            m_iPrtPenWidth(i) = 18
            m_dPrtSolidDotRadius(i) = 0.18
        Next

        m_iPrtPenColor(100) = &H0
        m_iPrtPenColor(101) = &H0
        m_iPrtPenColor(102) = &HFF
        m_iPrtPenColor(103) = &HFF00
        m_iPrtPenColor(104) = &HFF0000
        m_iPrtPenColor(105) = &HFFFF
        m_iPrtPenColor(106) = &HFF00FF
        m_iPrtPenColor(107) = &HFFFF00
        m_iPrtPenColor(108) = &HFFFFFF
        m_iPrtPenColor(109) = &H8000C0
        m_iPrtPenColor(110) = &H4080C0
        m_iPrtPenColor(111) = &H80FF
        m_iPrtPenColor(112) = &H80C080
        m_iPrtPenColor(113) = &HFF8000
        m_iPrtPenColor(114) = &HFF4080
        m_iPrtPenColor(115) = &HC0C0C0
        m_iPrtPenColor(116) = &H808080

        For i = 117 To 132
            m_iPrtPenColor(i) = &HC0C0C0
        Next

        For i = 133 To 356
            m_iPrtPenColor(i) = &H0
        Next

        ' Line types 2 to 9 each get a value, a unit-dot count and a screen and print pitch.
        ' ReadHeader2 reads these same four fields for 2 to 9, in the same order.
        m_iLineType(2) = -1717986919
        m_iSpecialLineUintDot(2) = 4
        m_iSpecialLinePich(2) = 1
        m_iPrtSpecialLinePich(2) = 10

        m_iLineType(3) = -1010580541
        m_iSpecialLineUintDot(3) = 8
        m_iSpecialLinePich(3) = 1
        m_iPrtSpecialLinePich(3) = 10

        m_iLineType(4) = -404232217
        m_iSpecialLineUintDot(4) = 8
        m_iSpecialLinePich(4) = 1
        m_iPrtSpecialLinePich(4) = 10

        m_iLineType(5) = -106956385
        m_iSpecialLineUintDot(5) = 16
        m_iSpecialLinePich(5) = 1
        m_iPrtSpecialLinePich(5) = 10

        m_iLineType(6) = -417793
        m_iSpecialLineUintDot(6) = 32
        m_iSpecialLinePich(6) = 1
        m_iPrtSpecialLinePich(6) = 10

        m_iLineType(7) = -229641649
        m_iSpecialLineUintDot(7) = 16
        m_iSpecialLinePich(7) = 1
        m_iPrtSpecialLinePich(7) = 10

        m_iLineType(8) = -897025
        m_iSpecialLineUintDot(8) = 32
        m_iSpecialLinePich(8) = 1
        m_iPrtSpecialLinePich(8) = 10

        m_iLineType(9) = 572662306
        m_iSpecialLineUintDot(9) = 4
        m_iSpecialLinePich(9) = 1
        m_iPrtSpecialLinePich(9) = 10

        ' Types 11 to 15 all share one m_iLineType value. They differ only in random width and
        ' pitch, and they have no unit-dot count, which matches the five-field records that
        ' ReadHeader2 reads for them.
        m_iLineType(11) = -860703958
        m_iRandomLineWide(11) = 1
        m_iSpecialLinePich(11) = 3
        m_iPrtRandomLineWide(11) = 1
        m_iPrtSpecialLinePich(11) = 5

        m_iLineType(12) = -860703958
        m_iRandomLineWide(12) = 1
        m_iSpecialLinePich(12) = 4
        m_iPrtRandomLineWide(12) = 1
        m_iPrtSpecialLinePich(12) = 10

        m_iLineType(13) = -860703958
        m_iRandomLineWide(13) = 2
        m_iSpecialLinePich(13) = 5
        m_iPrtRandomLineWide(13) = 2
        m_iPrtSpecialLinePich(13) = 15

        m_iLineType(14) = -860703958
        m_iRandomLineWide(14) = 2
        m_iSpecialLinePich(14) = 6
        m_iPrtRandomLineWide(14) = 2
        m_iPrtSpecialLinePich(14) = 20

        m_iLineType(15) = -860703958
        m_iRandomLineWide(15) = 2
        m_iSpecialLinePich(15) = 7
        m_iPrtRandomLineWide(15) = 2
        m_iPrtSpecialLinePich(15) = 25

        ' Types 16 to 19 use the same four-field layout as 2 to 9.
        m_iLineType(16) = -417793
        m_iSpecialLineUintDot(16) = 32
        m_iSpecialLinePich(16) = 2
        m_iPrtSpecialLinePich(16) = 20

        m_iLineType(17) = -897025
        m_iSpecialLineUintDot(17) = 32
        m_iSpecialLinePich(17) = 2
        m_iPrtSpecialLinePich(17) = 20

        m_iLineType(18) = -98305
        m_iSpecialLineUintDot(18) = 32
        m_iSpecialLinePich(18) = 2
        m_iPrtSpecialLinePich(18) = 20

        m_iLineType(19) = -98305
        m_iSpecialLineUintDot(19) = 32
        m_iSpecialLinePich(19) = 4
        m_iPrtSpecialLinePich(19) = 40

        ' This loop first gives 30 to 62 common defaults. The assignments after it must stay below
        ' it, or the loop would overwrite them.
        For i = 30 To 62
            m_iLineType(i) = 0
            m_iSpecialLineUintDot(i) = 32
            m_iSpecialLinePich(i) = 1
            m_iPrtSpecialLinePich(i) = 10
        Next

        ' These overrides cover only 31 to 46. Types 30 and 47 to 62 keep the value 0 from the
        ' loop.
        m_iLineType(31) = -1
        m_iLineType(32) = -29360577
        m_iLineType(33) = -267390961
        m_iLineType(34) = -278529
        m_iLineType(35) = -1118209
        m_iLineType(36) = -4473857
        m_iLineType(37) = 269488144
        m_iLineType(38) = -147457
        m_iLineType(39) = -598017
        m_iLineType(40) = -2063361
        m_iLineType(41) = -58724065
        m_iLineType(42) = -8117761
        m_iLineType(43) = -117471089
        m_iLineType(44) = -32472001
        m_iLineType(45) = -100719457
        m_iLineType(46) = -1

        ' These are unit-dot overrides for selected types. Type 30 drops to 0, and the rest of 30
        ' to 62 keep 32.
        m_iSpecialLineUintDot(30) = 0
        m_iSpecialLineUintDot(32) = 16
        m_iSpecialLineUintDot(33) = 16
        m_iSpecialLineUintDot(37) = 8
        m_iSpecialLineUintDot(48) = 16
        m_iSpecialLineUintDot(49) = 16
        m_iSpecialLineUintDot(53) = 8

        ' Type 30 has its screen and print pitch cleared as well, so every setting of that type is
        ' zero.
        m_iSpecialLinePich(30) = 0
        m_iPrtSpecialLinePich(30) = 0

        m_iPrtSpecialLinePich(32) = 15
        m_iPrtSpecialLinePich(33) = 24
        m_iPrtSpecialLinePich(34) = 15
        m_iPrtSpecialLinePich(35) = 17
        m_iPrtSpecialLinePich(36) = 19
        m_iPrtSpecialLinePich(37) = 7
        m_iPrtSpecialLinePich(38) = 19
        m_iPrtSpecialLinePich(39) = 24
        m_iPrtSpecialLinePich(40) = 9
        m_iPrtSpecialLinePich(41) = 17
        m_iPrtSpecialLinePich(42) = 11
        m_iPrtSpecialLinePich(43) = 19
        m_iPrtSpecialLinePich(44) = 13
        m_iPrtSpecialLinePich(45) = 20

        ' The whole table is cleared first, so any type not assigned below keeps an empty name,
        ' zero segments and zero pitches.
        For i = 0 To 32
            m_strUDLineTypeName(i) = ""
            m_iUDLineTypeSegment(i) = 0
            For j = 1 To 10
                m_dUDLineTypePitch(i, j) = 0
            Next
        Next

        ' Names go into slots 1 to 16. Slot 0 and slots 17 to 32 stay empty.
        m_strUDLineTypeName(1) = "continuous"
        m_strUDLineTypeName(2) = "dashed"
        m_strUDLineTypeName(3) = "dashed spaced"
        m_strUDLineTypeName(4) = "long dashed dotted"
        m_strUDLineTypeName(5) = "long dashed double-dotted"
        m_strUDLineTypeName(6) = "long dashed triplicate-dotted"
        m_strUDLineTypeName(7) = "dotted"
        m_strUDLineTypeName(8) = "chain"
        m_strUDLineTypeName(9) = "chain double dash"
        m_strUDLineTypeName(10) = "dashed dotted"
        m_strUDLineTypeName(11) = "double-dashed dotted"
        m_strUDLineTypeName(12) = "dashed double-dotted"
        m_strUDLineTypeName(13) = "double-dashed double-dotted"
        m_strUDLineTypeName(14) = "dashed triplicate-dotted"
        m_strUDLineTypeName(15) = "double-dashed triplicate-dotted"
        m_strUDLineTypeName(16) = "undefined"

        ' Segment counts are set for types 2 to 15 only. Types 0, 1 and 16 to 32 keep the 0 set by
        ' the clearing loop.
        m_iUDLineTypeSegment(2) = 2
        m_iUDLineTypeSegment(3) = 2
        m_iUDLineTypeSegment(4) = 4
        m_iUDLineTypeSegment(5) = 6
        m_iUDLineTypeSegment(6) = 8
        m_iUDLineTypeSegment(7) = 2
        m_iUDLineTypeSegment(8) = 4
        m_iUDLineTypeSegment(9) = 6
        m_iUDLineTypeSegment(10) = 4
        m_iUDLineTypeSegment(11) = 6
        m_iUDLineTypeSegment(12) = 6
        m_iUDLineTypeSegment(13) = 8
        m_iUDLineTypeSegment(14) = 8
        m_iUDLineTypeSegment(15) = 10

        ' Only the listed steps get values. For example, type 3 has steps 1 and 2 (6 and 1.5), and
        ' its steps 3 to 10 stay 0.
        m_dUDLineTypePitch(3, 1) = 6
        m_dUDLineTypePitch(3, 2) = 1.5

        m_dUDLineTypePitch(4, 1) = 6
        m_dUDLineTypePitch(4, 2) = 6

        m_dUDLineTypePitch(5, 1) = 12
        m_dUDLineTypePitch(5, 2) = 1.5
        m_dUDLineTypePitch(5, 3) = 0.25
        m_dUDLineTypePitch(5, 4) = 1.5

        m_dUDLineTypePitch(6, 1) = 12
        m_dUDLineTypePitch(6, 2) = 1.5
        m_dUDLineTypePitch(6, 3) = 0.25
        m_dUDLineTypePitch(6, 4) = 1.5
        m_dUDLineTypePitch(6, 5) = 0.25
        m_dUDLineTypePitch(6, 6) = 1.5

        m_dUDLineTypePitch(7, 1) = 12
        m_dUDLineTypePitch(7, 2) = 1.5
        m_dUDLineTypePitch(7, 3) = 0.25
        m_dUDLineTypePitch(7, 4) = 1.5
        m_dUDLineTypePitch(7, 5) = 0.25
        m_dUDLineTypePitch(7, 6) = 1.5
        m_dUDLineTypePitch(7, 7) = 0.25
        m_dUDLineTypePitch(7, 8) = 1.5

        m_dUDLineTypePitch(8, 1) = 0.25
        m_dUDLineTypePitch(8, 2) = 1.5

        m_dUDLineTypePitch(9, 1) = 12
        m_dUDLineTypePitch(9, 2) = 1.5
        m_dUDLineTypePitch(9, 3) = 3.5
        m_dUDLineTypePitch(9, 4) = 1.5

        m_dUDLineTypePitch(10, 1) = 12
        m_dUDLineTypePitch(10, 2) = 1.5
        m_dUDLineTypePitch(10, 3) = 3.5
        m_dUDLineTypePitch(10, 4) = 1.5
        m_dUDLineTypePitch(10, 5) = 3.5
        m_dUDLineTypePitch(10, 6) = 1.5

        m_dUDLineTypePitch(11, 1) = 6
        m_dUDLineTypePitch(11, 2) = 1.5
        m_dUDLineTypePitch(11, 3) = 0.25
        m_dUDLineTypePitch(11, 4) = 1.5

        m_dUDLineTypePitch(12, 1) = 6
        m_dUDLineTypePitch(12, 2) = 1.5
        m_dUDLineTypePitch(12, 3) = 6
        m_dUDLineTypePitch(12, 4) = 1.5
        m_dUDLineTypePitch(12, 5) = 0.25
        m_dUDLineTypePitch(12, 6) = 1.5

        m_dUDLineTypePitch(13, 1) = 6
        m_dUDLineTypePitch(13, 2) = 1.5
        m_dUDLineTypePitch(13, 3) = 0.25
        m_dUDLineTypePitch(13, 4) = 1.5
        m_dUDLineTypePitch(13, 5) = 0.25
        m_dUDLineTypePitch(13, 6) = 1.5

        m_dUDLineTypePitch(14, 1) = 6
        m_dUDLineTypePitch(14, 2) = 1.5
        m_dUDLineTypePitch(14, 3) = 6
        m_dUDLineTypePitch(14, 4) = 1.5
        m_dUDLineTypePitch(14, 5) = 0.25
        m_dUDLineTypePitch(14, 6) = 1.5
        m_dUDLineTypePitch(14, 7) = 0.25
        m_dUDLineTypePitch(14, 8) = 1.5

        m_dUDLineTypePitch(15, 1) = 6
        m_dUDLineTypePitch(15, 2) = 1.5
        m_dUDLineTypePitch(15, 3) = 0.25
        m_dUDLineTypePitch(15, 4) = 1.5
        m_dUDLineTypePitch(15, 5) = 0.25
        m_dUDLineTypePitch(15, 6) = 1.5
        m_dUDLineTypePitch(15, 7) = 0.25
        m_dUDLineTypePitch(15, 8) = 1.5

        m_dUDLineTypePitch(16, 1) = 6
        m_dUDLineTypePitch(16, 2) = 1.5
        m_dUDLineTypePitch(16, 3) = 6
        m_dUDLineTypePitch(16, 4) = 1.5
        m_dUDLineTypePitch(16, 5) = 0.25
        m_dUDLineTypePitch(16, 6) = 1.5
        m_dUDLineTypePitch(16, 7) = 0.25
        m_dUDLineTypePitch(16, 8) = 1.5
        m_dUDLineTypePitch(16, 9) = 0.25
        m_dUDLineTypePitch(16, 10) = 1.5

        m_iDrawScreenSolidDot = 0
        m_iDrawPrtSolidDot = 0

        m_iBitMapFirstDraw = 0
        m_iReverseDraw = 0
        m_iReverseSearch = 0
        m_iColorPrint = 0
        m_iLayOrderPrint = 0
        m_iColorOrderPrint = 0
        m_iPrtContinue = 0
        m_iPrtCommonGray = 0
        m_iPrtDispOnlyNonDraw = 0
        m_iDrawTime = 0
        m_iEyeInit = 0
        ' The three horizontal eye positions share one default, while the depth and height values
        ' are set one by one.
        m_iEye_H_Position_1 = -4500
        m_iEye_H_Position_2 = -4500
        m_iEye_H_Position_3 = -4500
        m_dEye_Z_Position_1 = 2000
        m_dEye_Y_Position_1 = 1000000
        m_dblEye_Z_Position_2 = 1000000
        m_dblEye_Y_Position_2 = 1000000
        m_dEye_V_Position_3 = 35.2643896827547
        m_dLineLengthDimension = 0
        m_dBoxDimensionX = 0
        m_dBoxDimensionY = 0
        m_dCircleRadiusDimension = 0
        m_iOptionalColor = 0
        m_iSolidColor = &H808080

        ' The ten text presets grow with their index: size 2 and 2.5 for presets 1 and 2, then n
        ' by n for preset n. The spacing is 0, 0.5 or 1, and the colour is (n + 1) \ 2, so preset
        ' 9 gets size 9, spacing 1 and colour 5.
        m_dTextX(1) = 2
        m_dTextY(1) = 2
        m_dTextInterval1_10(1) = 0
        m_iTextColor1_10(1) = 1
        m_dTextX(2) = 2.5
        m_dTextY(2) = 2.5
        m_dTextInterval1_10(2) = 0
        m_iTextColor1_10(2) = 1
        m_dTextX(3) = 3
        m_dTextY(3) = 3
        m_dTextInterval1_10(3) = 0.5
        m_iTextColor1_10(3) = 2
        m_dTextX(4) = 4
        m_dTextY(4) = 4
        m_dTextInterval1_10(4) = 0.5
        m_iTextColor1_10(4) = 2
        m_dTextX(5) = 5
        m_dTextY(5) = 5
        m_dTextInterval1_10(5) = 0.5
        m_iTextColor1_10(5) = 3
        m_dTextX(6) = 6
        m_dTextY(6) = 6
        m_dTextInterval1_10(6) = 0.5
        m_iTextColor1_10(6) = 3
        m_dTextX(7) = 7
        m_dTextY(7) = 7
        m_dTextInterval1_10(7) = 1
        m_iTextColor1_10(7) = 4
        m_dTextX(8) = 8
        m_dTextY(8) = 8
        m_dTextInterval1_10(8) = 1
        m_iTextColor1_10(8) = 4
        m_dTextX(9) = 9
        m_dTextY(9) = 9
        m_dTextInterval1_10(9) = 1
        m_iTextColor1_10(9) = 5
        m_dTextX(10) = 10
        m_dTextY(10) = 10
        m_dTextInterval1_10(10) = 1
        m_iTextColor1_10(10) = 5

        ' These current text defaults equal preset 3: size 3 by 3, spacing 0.5 and colour 2.
        m_dTextSizeX = 3
        m_dTextSizeY = 3
        m_dTextInterval = 0.5
        m_iTextColor = 2
        m_iTextType = 3
        m_dTextPosiBetweenLines = 0
        m_dTextNumber = 0
        m_iTextShiftPositionOn = 0
        ' Both shift tables run -1, 0, 1 over slots 0 to 2.
        m_dTextShiftPositionX(0) = -1
        m_dTextShiftPositionX(1) = 0
        m_dTextShiftPositionX(2) = 1
        m_dTextShiftPositionY(0) = -1
        m_dTextShiftPositionY(1) = 0
        m_dTextShiftPositionY(2) = 1

        ' All 16 integer and 5 double placeholders are cleared, matching the slots that
        ' ReadHeader2 fills.
        For i = 0 To 15
            m_iDummy(i) = 0
        Next

        For i = 0 To 4
            m_dDummy(i) = 0
        Next
    End Sub

    ''' <summary>
    ''' Group 0 and layer 0 of each group get state 3, and all others get 2. With those defaults
    ''' SetLayerName gives every layer neither flag: 3 And 3 = 3, 3 And 2 = 2 and 2 And 2 = 2. Names
    ''' are emptied, scales set to 1 and protection cleared.
    ''' </summary>
    Public Sub ResetLayer()
        Dim i, j As Integer
        m_iWriteGroupLay = 0
        For i = 0 To 15
            m_strGroupLayName(i) = ""
            If i = 0 Then
                m_iGroupLay(i) = 3
            Else
                m_iGroupLay(i) = 2
            End If
            m_iWriteLay(i) = 0
            m_dScale(i) = 1
            m_iGroupLayProtect(i) = 0
            For j = 0 To 15
                m_strLayName(i, j) = ""
                If j = 0 Then
                    m_iLay(i, j) = 3
                Else
                    m_iLay(i, j) = 2
                End If
                m_iLayProtect(i, j) = 0
            Next
        Next
    End Sub

    ''' <summary>
    ''' Must be called first, on a file opened for reading and positioned at the signature. It
    ''' returns 0 if the first eight characters are not "JwwData.", and the file version otherwise.
    ''' On a mismatch the version and memo fields keep their earlier values.
    ''' </summary>
    Public Function ReadHeader1(ByRef iFileNumber As Integer) As Integer
        Dim strDMY As String

        ' The eight-space buffer gives FileGet the signature's length to fill.
        strDMY = Space(8)
        ' A record number of -1 means reading continues from the current file position.
        FileGet(iFileNumber, strDMY, -1)
        If strDMY <> "JwwData." Then
            ReadHeader1 = 0
        Else
            ' The version is read before the memo and is kept in m_iVerNo because ReadHeader2
            ' depends on it.
            FileGet(iFileNumber, m_iVerNo)
            ReadHeader1 = m_iVerNo
            m_strMemo = Utility.GetText(iFileNumber, 0)
        End If
    End Function

    ''' <summary>
    ''' Must follow a successful ReadHeader1 on the same file number: it starts at the position
    ''' ReadHeader1 left and uses the m_iVerNo that call stored. The result is 0 when every read
    ''' succeeds, because the function value is never assigned on that path.
    ''' </summary>
    Public Function ReadHeader2(ByRef iFileNumber As Integer) As Integer
        Dim i As Integer, j As Integer

        ' Any runtime error during the reads jumps to err_. The fields read before the failure
        ' keep their new values, and the rest keep their old ones.
        On Error GoTo err_
        FileGet(iFileNumber, m_iDrawingSize)
        FileGet(iFileNumber, m_iWriteGroupLay)
        ' FileGet reads according to the target field's type, so the field types fix the file
        ' layout. Each group here takes four values plus 16 layer pairs. Changing the type of any
        ' field would shift every read that follows.
        For i = 0 To 15
            FileGet(iFileNumber, m_iGroupLay(i))
            FileGet(iFileNumber, m_iWriteLay(i))
            FileGet(iFileNumber, m_dScale(i))
            FileGet(iFileNumber, m_iGroupLayProtect(i))
            For j = 0 To 15
                FileGet(iFileNumber, m_iLay(i, j))
                FileGet(iFileNumber, m_iLayProtect(i, j))
            Next
        Next
        ' The first 14 placeholders sit between the layer block and the five dimension values.
        For i = 0 To 13
            FileGet(iFileNumber, m_iDummy(i))
        Next
        FileGet(iFileNumber, m_iDimension1)
        FileGet(iFileNumber, m_iDimension2)
        FileGet(iFileNumber, m_iDimension3)
        FileGet(iFileNumber, m_iDimension4)
        FileGet(iFileNumber, m_iDimension5)

        FileGet(iFileNumber, m_iDummy(14))

        FileGet(iFileNumber, m_iMaxDrawWid)
        FileGet(iFileNumber, m_dPrtGentenX)
        FileGet(iFileNumber, m_dPrtGentenY)
        FileGet(iFileNumber, m_dPrtMagnification)
        FileGet(iFileNumber, m_iPrtSet)
        FileGet(iFileNumber, m_iScaleMode)
        FileGet(iFileNumber, m_dScaleDisplayMin)
        FileGet(iFileNumber, m_dScaleDisplayIntervalX)
        FileGet(iFileNumber, m_dScaleDisplayIntervalY)
        FileGet(iFileNumber, m_dScaleBasePointX)
        FileGet(iFileNumber, m_dScaleBasePointY)

        ' The 256 layer names come in group-major order, (0,0), (0,1) up to (15,15), followed by
        ' the 16 group names.
        For i = 0 To 15
            For j = 0 To 15
                m_strLayName(i, j) = Utility.GetText(iFileNumber, 0)
            Next
        Next
        For i = 0 To 15
            m_strGroupLayName(i) = Utility.GetText(iFileNumber, 0)
        Next
        FileGet(iFileNumber, m_dSunShadowLevel)
        FileGet(iFileNumber, m_dSunShadowLatitude)
        FileGet(iFileNumber, m_iSunShadow9_15JiFlg)
        FileGet(iFileNumber, m_dKabeSunShadowLevel)
        FileGet(iFileNumber, m_dSkyFactorLevel)
        FileGet(iFileNumber, m_dSkyFactorArcR)
        FileGet(iFileNumber, m_iMMValley3D)
        FileGet(iFileNumber, m_dScalingFactor)
        FileGet(iFileNumber, m_dDPStartX)
        FileGet(iFileNumber, m_dDPStartY)
        FileGet(iFileNumber, m_dRangeMagnification)
        FileGet(iFileNumber, m_dDPRangeStartX)
        FileGet(iFileNumber, m_dDPRangeStartY)

        ' The eight zoom-jump records take four values each, in the order magnification, X, Y,
        ' group.
        For i = 1 To 8
            FileGet(iFileNumber, m_dZoomJumpMagnification(i))
            FileGet(iFileNumber, m_dDPZoomJumpStartX(i))
            FileGet(iFileNumber, m_dblDPZoomJumpStartY(i))
            FileGet(iFileNumber, m_iZoomJumpGroupLay(i))
        Next
        ' The integer placeholder m_iDummy(15) comes between the third and fourth double
        ' placeholders, so this exact interleaving is needed to stay aligned.
        FileGet(iFileNumber, m_dDummy(0))
        FileGet(iFileNumber, m_dDummy(1))
        FileGet(iFileNumber, m_dDummy(2))
        FileGet(iFileNumber, m_iDummy(15))
        FileGet(iFileNumber, m_dDummy(3))
        FileGet(iFileNumber, m_dDummy(4))

        FileGet(iFileNumber, m_dTextBG)
        FileGet(iFileNumber, m_iTextBG)
        For i = 0 To 9
            FileGet(iFileNumber, m_dMultiLineInterval(i))
        Next
        FileGet(iFileNumber, m_dBothsidesMultiLineTomeDe)

        ' Screen pens 0 to 9 are read as colour and width pairs. Print pens then add a dot radius,
        ' making three values per record.
        For i = 0 To 9
            FileGet(iFileNumber, m_iPenColor(i))
            FileGet(iFileNumber, m_iPenWidth(i))
        Next
        For i = 0 To 9
            FileGet(iFileNumber, m_iPrtPenColor(i))
            FileGet(iFileNumber, m_iPrtPenWidth(i))
            FileGet(iFileNumber, m_dPrtSolidDotRadius(i))
        Next
        ' The three line-type ranges skip type 10, matching the defaults. Types 11 to 15 use a
        ' five-field record, while 2 to 9 and 16 to 19 use four fields.
        For i = 2 To 9
            FileGet(iFileNumber, m_iLineType(i))
            FileGet(iFileNumber, m_iSpecialLineUintDot(i))
            FileGet(iFileNumber, m_iSpecialLinePich(i))
            FileGet(iFileNumber, m_iPrtSpecialLinePich(i))
        Next
        For i = 11 To 15
            FileGet(iFileNumber, m_iLineType(i))
            FileGet(iFileNumber, m_iRandomLineWide(i))
            FileGet(iFileNumber, m_iSpecialLinePich(i))
            FileGet(iFileNumber, m_iPrtRandomLineWide(i))
            FileGet(iFileNumber, m_iPrtSpecialLinePich(i))
        Next
        For i = 16 To 19
            FileGet(iFileNumber, m_iLineType(i))
            FileGet(iFileNumber, m_iSpecialLineUintDot(i))
            FileGet(iFileNumber, m_iSpecialLinePich(i))
            FileGet(iFileNumber, m_iPrtSpecialLinePich(i))
        Next
        FileGet(iFileNumber, m_iDrawScreenSolidDot)
        FileGet(iFileNumber, m_iDrawPrtSolidDot)
        FileGet(iFileNumber, m_iBitMapFirstDraw)
        FileGet(iFileNumber, m_iReverseDraw)
        FileGet(iFileNumber, m_iReverseSearch)
        FileGet(iFileNumber, m_iColorPrint)
        FileGet(iFileNumber, m_iLayOrderPrint)
        FileGet(iFileNumber, m_iColorOrderPrint)
        FileGet(iFileNumber, m_iPrtContinue)
        FileGet(iFileNumber, m_iPrtCommonGray)
        FileGet(iFileNumber, m_iPrtDispOnlyNonDraw)
        FileGet(iFileNumber, m_iDrawTime)
        FileGet(iFileNumber, m_iEyeInit)
        FileGet(iFileNumber, m_iEye_H_Position_1)
        FileGet(iFileNumber, m_iEye_H_Position_2)
        FileGet(iFileNumber, m_iEye_H_Position_3)
        FileGet(iFileNumber, m_dEye_Z_Position_1)
        FileGet(iFileNumber, m_dEye_Y_Position_1)
        FileGet(iFileNumber, m_dblEye_Z_Position_2)
        FileGet(iFileNumber, m_dblEye_Y_Position_2)
        FileGet(iFileNumber, m_dEye_V_Position_3)
        FileGet(iFileNumber, m_dLineLengthDimension)
        FileGet(iFileNumber, m_dBoxDimensionX)
        FileGet(iFileNumber, m_dBoxDimensionY)
        FileGet(iFileNumber, m_dCircleRadiusDimension)
        FileGet(iFileNumber, m_iOptionalColor)
        FileGet(iFileNumber, m_iSolidColor)
        ' The extended tables exist only from version 420 on. A file of version 300, for example,
        ' goes straight to the text presets, and the extended pens and line types keep their prior
        ' values.
        If 420 <= m_iVerNo Then
            For i = 100 To 356
                FileGet(iFileNumber, m_iPenColor(i))
                FileGet(iFileNumber, m_iPenWidth(i))
            Next
            For i = 100 To 356
                ' The offset pairs print pen i with name i - 100: pen 100 with name 0 and pen 356
                ' with name 256, the last slot of m_strUDColorName.
                m_strUDColorName(i - 100) = Utility.GetText(iFileNumber, 0)
                FileGet(iFileNumber, m_iPrtPenColor(i))
                FileGet(iFileNumber, m_iPrtPenWidth(i))
                FileGet(iFileNumber, m_dPrtSolidDotRadius(i))
            Next
            For i = 30 To 62
                FileGet(iFileNumber, m_iLineType(i))
                FileGet(iFileNumber, m_iSpecialLineUintDot(i))
                FileGet(iFileNumber, m_iSpecialLinePich(i))
                FileGet(iFileNumber, m_iPrtSpecialLinePich(i))
            Next
            ' Each of the 33 user line types is a name, a segment count and exactly ten pitches,
            ' whatever the segment count is.
            For i = 0 To 32
                m_strUDLineTypeName(i) = Utility.GetText(iFileNumber, 0)
                FileGet(iFileNumber, m_iUDLineTypeSegment(i))
                For j = 1 To 10
                    FileGet(iFileNumber, m_dUDLineTypePitch(i, j))
                Next
            Next
        End If
        ' The text presets and text settings are read for every version, after the optional block.
        For i = 1 To 10
            FileGet(iFileNumber, m_dTextX(i))
            FileGet(iFileNumber, m_dTextY(i))
            FileGet(iFileNumber, m_dTextInterval1_10(i))
            FileGet(iFileNumber, m_iTextColor1_10(i))
        Next
        FileGet(iFileNumber, m_dTextSizeX)
        FileGet(iFileNumber, m_dTextSizeY)
        FileGet(iFileNumber, m_dTextInterval)
        FileGet(iFileNumber, m_iTextColor)
        FileGet(iFileNumber, m_iTextType)
        FileGet(iFileNumber, m_dTextPosiBetweenLines)
        FileGet(iFileNumber, m_dTextNumber)
        FileGet(iFileNumber, m_iTextShiftPositionOn)
        For i = 0 To 2
            FileGet(iFileNumber, m_dTextShiftPositionX(i))
        Next
        For i = 0 To 2
            FileGet(iFileNumber, m_dTextShiftPositionY(i))
        Next
        ' Leaving here skips the error handler, so a complete read returns 0.
        Exit Function
err_:
        ' On failure, the function returns the file's current position from Loc, which shows how
        ' far reading got before the error.
        ReadHeader2 = CInt(Loc(iFileNumber))
    End Function

    ''' <summary>
    ''' Makes exactly 256 Utility.CreateZLayer calls, one for each (group, layer) pair, in
    ''' group-major order. It reads the current state and name arrays and changes no field.
    ''' </summary>
    Public Sub SetLayerName()
        Dim i, level, group, check, j As Integer
        Dim bLayerIsOff As Boolean
        Dim bLayerIsLocked As Boolean
        Dim strLayerName As String
        bLayerIsOff = False
        bLayerIsLocked = False

        For i = 0 To 15
            For j = 0 To 15
                ' The group state is read inside the inner loop, so every layer of group i is
                ' combined with that group's single state.
                group = m_iGroupLay(i)
                level = m_iLay(i, j)

                check = group And level

                ' A result of 1 sets bLayerIsLocked, and 2 or 3 clears both flags. A result of 0
                ' sets bLayerIsOff only when the group or layer state itself is 0: group 0 with
                ' layer 3 gives bLayerIsOff, but group 2 with layer 1 gives neither. A result
                ' outside 0 to 3, possible only with a state above 3 or below 0, matches no case
                ' and keeps the flags from the previous pair.
                Select Case check
                    Case 1
                        bLayerIsOff = False
                        bLayerIsLocked = True
                    Case 2, 3
                        bLayerIsOff = False
                        bLayerIsLocked = False
                    Case 0
                        If group = 0 Or level = 0 Then
                            bLayerIsOff = True
                        Else
                            bLayerIsOff = False
                        End If
                        bLayerIsLocked = False
                End Select

                strLayerName = m_strLayName(i, j)
                ' Spaces in the stored name become the full-width ideographic space U+3000, and
                ' other characters are kept.
                strLayerName = strLayerName.Replace(" ", ChrW(&H3000))
                ' The uppercase hex indices go in front of the name. Group 10, layer 15 named
                ' "wall" becomes "A-Fwall", and an empty name gives just "A-F".
                strLayerName = i.ToString("X") + "-" + j.ToString("X") + strLayerName

                Call Utility.CreateZLayer(strLayerName, bLayerIsOff, bLayerIsLocked)

            Next
        Next
    End Sub
End Class
