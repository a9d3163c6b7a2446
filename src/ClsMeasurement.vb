' Holds the measurement settings of a recipe. For each of eight controllers it keeps encoder and
' AD interface settings, amplifier gains for six AD boards and 80 feeding channels. It also keeps
' a name, two feeding-channel mappings and a bias for each of the 384 AD channels. The constructor
' sizes the arrays and calls OnNew, which fills each structure through its Initialize method.
' After that the properties read and write these arrays: they return a fixed default and ignore
' writes when mbValid is False, most also do so when an index is out of range, and every accepted
' write sets mbModified. WriteTo emits everything as labelled comma-separated lines, ReadFrom
' takes them back by position with the file version deciding which blocks are present, and Clone
' copies the object without sharing any of these arrays.
Imports Foundation

<Serializable()>
Partial Public Class clsMeasurement
    Inherits clsRecipeBase
    Implements ICloneable

#Region "Const/Enum/Structure"
    ''' <summary>
    ''' Total AD channels, six boards of 64 each; this is why the sensor arrays hold 384 entries and
    ''' why sensor blocks in the file are six rows of 64 values.
    ''' </summary>
    Private Const cMaxADChs As Integer = 384
    ''' <summary>
    ''' Multiplied by cMaxChs32 in the constructor, 12 * 32 = 384 gives the sensor name array the
    ''' same length as cMaxADChs.
    ''' </summary>
    Private Const cMaxChs As Integer = 12
    Private Const cMaxChs32 As Integer = 32
    ''' <summary>
    ''' First dimension of mnFGCh: each AD channel has two feeding-channel entries, matching the 0
    ''' to 1 range that FGChOfADCh accepts for nFGIdx.
    ''' </summary>
    Private Const cMaxFeedingADSets As Integer = 2
    ' Read length used while the read-length detection is off.
    Private Const cOptDist As Integer = 10000

    ''' <summary>
    ''' One feeding channel: amplitude in thousandths, inverse amplitude, pulse phase.
    ''' </summary>
    Private Structure typFeedingCh
        Public bEnable As Boolean
        Public nAmpl As Integer
        ''' <summary>
        ''' Defaults to 100 when a file older than version 1018 is read, and FGInvVolt returns 100
        ''' when it cannot read the array.
        ''' </summary>
        Public nInvAmpl As Short
        Public bInvEnable As Boolean
        Public bPlsEnable As Boolean
        Public nPlsPhase As Short
    End Structure

    ''' <summary>
    ''' Two sensor voltage lower limits, stored as whole thousandths; VoltLowLimit scales them by
    ''' 1000 in each direction.
    ''' </summary>
    Private Structure typMsr
        Public nVoltLowLimit() As Short

        Public Sub Initialize()
            ' An upper bound of 1 gives two elements, indices 0 and 1, matching the two values on
            ' the LowLimit line of the file.
            ReDim nVoltLowLimit(1)
        End Sub
    End Structure

    ''' <summary>
    ''' Gains for the 64 channels of one AD board, in the same order as the 64 values that follow a
    ''' Gain label in the file.
    ''' </summary>
    Private Structure typADBoardParam
        Public bytAmpGain() As Byte

        Public Sub Initialize()
            ReDim bytAmpGain(63)
        End Sub
    End Structure

    ''' <summary>
    ''' All settings for one controller; mudtMeasurementDB holds one of these for each of the eight
    ''' controllers.
    ''' </summary>
    Private Structure typMeasurementDB
        Public udtADIFParam As clsParamBase.typADParam
        Public udtADBdParam() As typADBoardParam
        Public udtFeedingCh() As typFeedingCh

        Public Sub Initialize()
            Dim i As Integer

            ' Six boards, 0 to 5, so that sensor \ 64 in AmpGain reaches every sensor from 0 to
            ' 383.
            ReDim udtADBdParam(5)
            For i = 0 To UBound(udtADBdParam)
                udtADBdParam(i).Initialize()
            Next
            ' Eighty feeding channels, 0 to 79, which the file stores as 8 rows of 10 values.
            ReDim udtFeedingCh(79)
        End Sub
    End Structure

    ''' <summary>
    ''' Read-length detection switch and distance. Initialize disables detection and sets the
    ''' distance to cOptDist, and ReadFrom relies on this for files older than version 1017.
    ''' </summary>
    Private Structure typADLenDetermination
        Public bEnable As Boolean
        Public nOptDist As Integer ' 読込長さ
        Public Sub Initialize()
            bEnable = False
            nOptDist = cOptDist
        End Sub
    End Structure
#End Region

#Region "Member variables"
    Private mudtMsr As typMsr
    ''' <summary>
    ''' One entry per controller, sized to 8 in the constructor; every controller-indexed property
    ''' accepts only 0 to 7.
    ''' </summary>
    Private mudtMeasurementDB() As typMeasurementDB
    Private mudtADLenDetermin As typADLenDetermination ' 読込長さ

    ''' <summary>
    ''' One name per AD channel, 384 entries, written and read as six quoted rows of 64.
    ''' </summary>
    Private mstrSensorName() As String

    '#Device 1017-1025
    Private mnFGchsASen As Short 'Number of feeding channels as a sensor
    Private mnFGCh(,) As Short  'Feeding channel from ADch(0) See cmbFGType in SensorSelect 
    ''' <summary>
    ''' Bias per AD channel; reset to 0 for files older than version 1025.
    ''' </summary>
    Private mfBias() As Single
#End Region

#Region "Sensor Voltage Lower Limit"
    ''' <summary>
    ''' Stored in thousandths, so writing 1.25 stores 1250 and reading gives 1250 / 1000 = 1.25;
    ''' storing into a Short rounds to the nearest whole thousandth. nIdx must be 0 or 1, because
    ''' this property checks only mbValid before indexing. A value times 1000 that is above the
    ''' Short range raises an overflow, since the conversion is implicit.
    ''' </summary>
    Default Public Property VoltLowLimit(ByVal nIdx As Integer) As Single
        Get
            Dim fRet As Single = 0
            If mbValid = False Then Return fRet
            fRet = mudtMsr.nVoltLowLimit(nIdx) / 1000
            Return fRet
        End Get
        Set(ByVal value As Single)
            If mbValid = False Then Exit Property
            mudtMsr.nVoltLowLimit(nIdx) = value * 1000
            mbModified = True
        End Set
    End Property
#End Region

#Region "ADIF Parameters"
    ''' <summary>
    ''' Controller index 0 to 7. An invalid object or an out-of-range index reads as 4 and ignores
    ''' writes; the encoder selection, scaler, wait and trigger frequency properties below follow
    ''' the same pattern but default to 0.
    ''' </summary>
    Public Property EncoderResolution(ByVal nCtrl As Short) As Integer
        Get
            Dim nRet As Integer = 4
            If Not (mbValid) Then Return nRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return nRet
            nRet = mudtMeasurementDB(nCtrl).udtADIFParam.nEncoderResolution
            Return nRet
        End Get
        Set(ByVal Value As Integer)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            mudtMeasurementDB(nCtrl).udtADIFParam.nEncoderResolution = Value
            mbModified = True
        End Set
    End Property

    Public Property EncoderSelection(ByVal nCtrl As Short) As Integer
        Get
            Dim nRet As Integer = 0
            If Not (mbValid) Then Return nRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return nRet
            nRet = mudtMeasurementDB(nCtrl).udtADIFParam.nEncoderSelection
            Return nRet
        End Get
        Set(ByVal Value As Integer)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            mudtMeasurementDB(nCtrl).udtADIFParam.nEncoderSelection = Value
            mbModified = True
        End Set
    End Property

    Public Property EncoderScaler(ByVal nCtrl As Short) As Integer
        Get
            Dim nRet As Integer = 0
            If Not (mbValid) Then Return nRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return nRet
            nRet = mudtMeasurementDB(nCtrl).udtADIFParam.nEncoderScaler
            Return nRet
        End Get
        Set(ByVal Value As Integer)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            mudtMeasurementDB(nCtrl).udtADIFParam.nEncoderScaler = Value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' Derived from two stored values and never stored itself: resolution 4 with scaler 2 gives 4 *
    ''' (2 + 1) = 12. The default of 1 applies only when mbValid is False or the index is out of
    ''' range.
    ''' </summary>
    Public ReadOnly Property SamplingPitch(ByVal nCtrl As Short) As Integer
        Get
            Dim nRet As Integer = 1
            If Not (mbValid) Then Return nRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return nRet
            ' Goes through the public properties rather than the array, so they check validity and
            ' range again; the earlier checks already guarantee the values are real.
            nRet = EncoderResolution(nCtrl) * (EncoderScaler(nCtrl) + 1)
            Return nRet
        End Get
    End Property

    Public Property MeasurementWait(ByVal nCtrl As Short) As Integer
        Get
            Dim nRet As Integer = 0
            If Not (mbValid) Then Return nRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return nRet
            nRet = mudtMeasurementDB(nCtrl).udtADIFParam.nMeasurementWait
            Return nRet
        End Get
        Set(ByVal Value As Integer)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            mudtMeasurementDB(nCtrl).udtADIFParam.nMeasurementWait = Value
            mbModified = True
        End Set
    End Property

    Public Property TriggerFreeFreq(ByVal nCtrl As Short) As Integer
        Get
            Dim nRet As Integer = 0
            If Not (mbValid) Then Return nRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return nRet
            nRet = mudtMeasurementDB(nCtrl).udtADIFParam.nTriggerFreeFreq
            Return nRet
        End Get
        Set(ByVal Value As Integer)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            mudtMeasurementDB(nCtrl).udtADIFParam.nTriggerFreeFreq = Value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 16, the same value ReadFrom sets for files older than version 1017, which have
    ''' no ADLen field.
    ''' </summary>
    Public Property ADDataLen(ByVal nCtrl As Short) As Integer
        Get
            Dim nRet As Integer = 16
            If Not (mbValid) Then Return nRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return nRet
            nRet = mudtMeasurementDB(nCtrl).udtADIFParam.nADDataLen
            Return nRet
        End Get
        Set(ByVal Value As Integer)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            mudtMeasurementDB(nCtrl).udtADIFParam.nADDataLen = Value
            mbModified = True
        End Set
    End Property
#End Region

#Region "AD Board Parameters"
    ''' <summary>
    ''' The flat sensor index is split into board and channel: sensor 130 gives board 130 \ 64 = 2
    ''' and channel 130 Mod 64 = 2. The split is computed before the range check, but the array is
    ''' indexed only after the check passes, so indices 0 to 383 reach boards 0 to 5.
    ''' </summary>
    Public Property AmpGain(ByVal nCtrl As Short, ByVal nSensor As Short) As Byte
        Get
            Dim nBoard, nBoardCh As Integer
            nBoard = nSensor \ 64
            nBoardCh = nSensor Mod 64
            Dim btRet As Byte = 0

            If Not (mbValid) Then Return btRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return btRet
            If nSensor < 0 OrElse cMaxADChs <= nSensor Then Return btRet

            btRet = mudtMeasurementDB(nCtrl).udtADBdParam(nBoard).bytAmpGain(nBoardCh)

            Return btRet
        End Get
        Set(ByVal Value As Byte)
            Dim nBoard, nBoardCh As Integer
            nBoard = nSensor \ 64
            nBoardCh = nSensor Mod 64

            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            If nSensor < 0 OrElse cMaxADChs <= nSensor Then Exit Property

            mudtMeasurementDB(nCtrl).udtADBdParam(nBoard).bytAmpGain(nBoardCh) = Value
            mbModified = True
        End Set
    End Property
#End Region

#Region "Feeding Channels"
    ''' <summary>
    ''' Feeding channel index 0 to 79 within controller 0 to 7; outside either range the getter
    ''' returns False and the setter does nothing. The other FG properties below use the same
    ''' checks.
    ''' </summary>
    Public Property FGON(ByVal nCtrl As Short, ByVal nFGCh As Short) As Boolean
        Get
            Dim bRet As Boolean = False
            If Not (mbValid) Then Return bRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return bRet
            If nFGCh < 0 OrElse 80 <= nFGCh Then Return bRet
            bRet = mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).bEnable
            Return bRet
        End Get
        Set(ByVal Value As Boolean)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            If nFGCh < 0 OrElse 80 <= nFGCh Then Exit Property
            mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).bEnable = Value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' Amplitude is kept in thousandths: writing 0.025 stores 25 and reading 25 gives 0.025. The
    ''' fallback of 0.025 is returned only when the value cannot be read.
    ''' </summary>
    Public Property FGVolt(ByVal nCtrl As Short, ByVal nFGCh As Short) As Single
        Get
            Dim fRet As Single = 0.025
            If Not (mbValid) Then Return fRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return fRet
            If nFGCh < 0 OrElse 80 <= nFGCh Then Return fRet
            fRet = mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).nAmpl / 1000
            Return fRet
        End Get
        Set(ByVal Value As Single)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            If nFGCh < 0 OrElse 80 <= nFGCh Then Exit Property
            mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).nAmpl = Value * 1000
            mbModified = True
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored inverse amplitude unscaled, unlike FGVolt; 100 is the fallback.
    ''' </summary>
    Public Property FGInvVolt(ByVal nCtrl As Short, ByVal nFGCh As Short) As Short
        Get
            Dim nRet As Short
            nRet = 100
            If Not (mbValid) Then Return nRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return nRet
            If nFGCh < 0 OrElse 80 <= nFGCh Then Return nRet
            nRet = mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).nInvAmpl
            Return nRet
        End Get
        Set(ByVal Value As Short)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            If nFGCh < 0 OrElse 80 <= nFGCh Then Exit Property
            mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).nInvAmpl = Value
            mbModified = True
        End Set
    End Property

    Public Property FGInvON(ByVal nCtrl As Short, ByVal nFGCh As Short) As Boolean
        Get
            Dim bRet As Boolean = False
            If Not (mbValid) Then Return bRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return bRet
            If nFGCh < 0 OrElse 80 <= nFGCh Then Return bRet
            bRet = mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).bInvEnable
            Return bRet
        End Get
        Set(ByVal Value As Boolean)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            If nFGCh < 0 OrElse 80 <= nFGCh Then Exit Property
            mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).bInvEnable = Value
            mbModified = True
        End Set
    End Property

    Public Property FGPlsON(ByVal nCtrl As Short, ByVal nFGCh As Short) As Boolean
        Get
            Dim bRet As Boolean = False
            If Not (mbValid) Then Return bRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return bRet
            If nFGCh < 0 OrElse 80 <= nFGCh Then Return bRet
            bRet = mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).bPlsEnable
            Return bRet
        End Get
        Set(ByVal Value As Boolean)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            If nFGCh < 0 OrElse 80 <= nFGCh Then Exit Property
            mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).bPlsEnable = Value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' Pulse phase is stored as given; files older than version 1026 do not carry it, and ReadFrom
    ''' leaves it unchanged for them.
    ''' </summary>
    Public Property FGPlsPhase(ByVal nCtrl As Short, ByVal nFGCh As Short) As Short
        Get
            Dim nRet As Short = 0
            If Not (mbValid) Then Return nRet
            If nCtrl < 0 OrElse 8 <= nCtrl Then Return nRet
            If nFGCh < 0 OrElse 80 <= nFGCh Then Return nRet
            nRet = mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).nPlsPhase
            Return nRet
        End Get
        Set(ByVal Value As Short)
            If Not (mbValid) Then Exit Property
            If nCtrl < 0 OrElse 8 <= nCtrl Then Exit Property
            If nFGCh < 0 OrElse 80 <= nFGCh Then Exit Property
            mudtMeasurementDB(nCtrl).udtFeedingCh(nFGCh).nPlsPhase = Value
            mbModified = True
        End Set
    End Property

#End Region

#Region "Sensor Names/Numbers"
    ''' <summary>
    ''' Reading index 999 returns "Sum" without touching the array, while writing index 999 is
    ''' rejected by the range check. When the object is invalid or the index is out of range, the
    ''' getter returns the index itself as text.
    ''' </summary>
    Public Property SensorName(ByVal nSenIdx As Integer) As String
        Get
            Dim strRet As String = CStr(nSenIdx)
            If mbValid = False Then Return strRet
            If nSenIdx = 999 Then
                Return "Sum"
            Else
                If nSenIdx < 0 OrElse cMaxADChs <= nSenIdx Then Return strRet
                strRet = mstrSensorName(nSenIdx)
                Return strRet
            End If
        End Get
        Set(ByVal value As String)
            If mbValid = False Then Exit Property
            If nSenIdx < 0 OrElse cMaxADChs <= nSenIdx Then Exit Property
            mstrSensorName(nSenIdx) = value
            mbModified = True
        End Set
    End Property

    ReadOnly Property SensorNameWithNo(ByVal nSenIdx As Integer) As String
        Get
            ' One-based and zero-padded to at least three digits: index 5 named "A" gives "006:A",
            ' and index 999 gives "1000:Sum".
            Dim strRet As String = String.Format("{0:000}:{1}", nSenIdx + 1, SensorName(nSenIdx))
            Return strRet
        End Get
    End Property

    ''' <summary>
    ''' Number of feeding channels per sensor, returned as 1 when invalid. For files older than
    ''' version 1017 ReadFrom also sets it to 1.
    ''' </summary>
    Public Property FGchsAAD() As Short
        Get
            Dim nRet As Short = 1
            If mbValid = False Then Return nRet
            Return mnFGchsASen
        End Get
        Set(ByVal value As Short)
            If mbValid = False Then Exit Property
            mnFGchsASen = value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' Single-index form that always uses the first mapping set, row 0 of mnFGCh.
    ''' </summary>
    Public Property FGChOfADCh(ByVal nSenIdx As Integer) As Short
        Get
            Dim nRet As Short = 0
            If Not (mbValid) Then Return nRet
            If nSenIdx < 0 OrElse cMaxADChs <= nSenIdx Then Return nRet
            nRet = mnFGCh(0, nSenIdx)
            Return nRet
        End Get
        Set(ByVal value As Short)
            If Not (mbValid) Then Exit Property
            If nSenIdx < 0 OrElse cMaxADChs <= nSenIdx Then Exit Property
            mnFGCh(0, nSenIdx) = value
            mbModified = True
        End Set
    End Property
    ''' <summary>
    ''' nFGIdx selects mapping set 0 or 1, matching cMaxFeedingADSets; sensor indices run 0 to 383.
    ''' </summary>
    Public Property FGChOfADCh(ByVal nFGIdx As Short, ByVal nSenIdx As Integer) As Short
        Get
            Dim nRet As Short = 0
            If Not (mbValid) Then Return nRet
            If nSenIdx < 0 OrElse cMaxADChs <= nSenIdx Then Return nRet
            If nFGIdx < 0 OrElse 2 <= nFGIdx Then Return nRet
            nRet = mnFGCh(nFGIdx, nSenIdx)
            Return nRet
        End Get
        Set(ByVal value As Short)
            If Not (mbValid) Then Exit Property
            If nSenIdx < 0 OrElse cMaxADChs <= nSenIdx Then Exit Property
            If nFGIdx < 0 OrElse 2 <= nFGIdx Then Exit Property
            mnFGCh(nFGIdx, nSenIdx) = value
            mbModified = True
        End Set
    End Property

    Public Property Bias(ByVal nSenIdx As Integer) As Single
        Get
            Dim fRet As Single = 0
            If Not (mbValid) Then Return fRet
            If nSenIdx < 0 OrElse cMaxADChs <= nSenIdx Then Return fRet
            fRet = mfBias(nSenIdx)
            Return fRet
        End Get
        Set(ByVal value As Single)
            If Not (mbValid) Then Exit Property
            If nSenIdx < 0 OrElse cMaxADChs <= nSenIdx Then Exit Property
            mfBias(nSenIdx) = value
            mbModified = True
        End Set
    End Property
#End Region

#Region "AD読込長さの決定"
    ''' <summary>
    ''' When invalid, reads as False and ignores writes; the value is saved as -1 or 0 on the
    ''' ADLenDet line.
    ''' </summary>
    Public Property ADLenDetUse() As Boolean
        Get
            Dim bRet As Boolean = False
            If Not (mbValid) Then Return bRet
            Return mudtADLenDetermin.bEnable
        End Get
        Set(ByVal Value As Boolean)
            If Not (mbValid) Then Exit Property
            mudtADLenDetermin.bEnable = Value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 rather than cOptDist when the object is invalid.
    ''' </summary>
    Public Property ADLenDetDist() As Integer
        Get
            Dim nRet As Integer = 0
            If Not (mbValid) Then Return nRet
            Return mudtADLenDetermin.nOptDist
        End Get
        Set(ByVal Value As Integer)
            If Not (mbValid) Then Exit Property
            mudtADLenDetermin.nOptDist = Value
            mbModified = True
        End Set
    End Property
#End Region

#Region "Base member"
    ''' <summary>
    ''' Resets every controller structure, the low limits and the read-length settings to their
    ''' initial sizes and values. mudtMeasurementDB must already be sized, since the loop takes its
    ''' bound from it; any error is reported in a message box, and the remaining steps are skipped.
    ''' </summary>
    Protected Overrides Sub OnNew()
        On Error GoTo EH
        Dim i As Integer = 0
        For i = 0 To UBound(mudtMeasurementDB)
            mudtMeasurementDB(i).Initialize()
        Next
        mudtMsr.Initialize()
        mudtADLenDetermin.Initialize()
        Exit Sub
EH:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description,
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Reads the block WriteTo produces, strictly by line position: labels in the first field of
    ''' each line are not checked. nVersion decides which blocks the file contains, and the missing
    ''' ones get defaults. Any conversion or index error jumps to EH, which reports it and returns
    ''' False. Fields assigned before the error keep their new values.
    ''' </summary>
    Friend Overrides Function ReadFrom(ByRef tfp As IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo EH
        Dim bResult As Boolean
        Dim strBuf() As String
        Dim i, i2, j, k As Integer

        ' The base fields come first because WriteTo writes them first; the base result becomes
        ' this method's result when no error occurs.
        bResult = MyBase.ReadFrom(tfp, nVersion)

        ' Skips the "*Measurement" banner line.
        tfp.ReadLine()

        For i = 0 To UBound(mudtMeasurementDB)
            ' Skips the "Ctrl" line that names the controller.
            tfp.ReadLine()
            ' Labels and values alternate on this line, so the values sit at the odd indices 1, 3,
            ' 5, 7, 9 and 11.
            strBuf = Split(tfp.ReadLine, ",")
            With mudtMeasurementDB(i)
                .udtADIFParam.nEncoderResolution = strBuf(1)
                .udtADIFParam.nEncoderSelection = strBuf(3)
                .udtADIFParam.nEncoderScaler = strBuf(5)
                .udtADIFParam.nMeasurementWait = strBuf(7)
                .udtADIFParam.nTriggerFreeFreq = strBuf(9)

                ' Version 1017 added ADLen as the twelfth field; earlier files get 16.
                If 1017 <= nVersion Then
                    .udtADIFParam.nADDataLen = strBuf(11)
                Else
                    .udtADIFParam.nADDataLen = 16
                End If

                With mudtMeasurementDB(i)
                    ' Six Gain lines, one per board, with the 64 gains in fields 1 to 64 after the
                    ' label.
                    For j = 0 To UBound(.udtADBdParam)
                        strBuf = Split(tfp.ReadLine, ",")
                        With .udtADBdParam(j)
                            For k = 0 To UBound(.bytAmpGain)
                                .bytAmpGain(k) = strBuf(k + 1)
                            Next
                        End With
                    Next

                    ' i2 runs across all 8 rows of 10, reaching channels 0 to 79, and is reset
                    ' before each block.
                    i2 = 0
                    For j = 0 To 8 - 1
                        strBuf = Split(tfp.ReadLine, ",")
                        For k = 0 To 10 - 1
                            .udtFeedingCh(i2).bEnable = CBool(strBuf(k + 1))
                            i2 += 1
                        Next
                    Next

                    ' From version 1019 amplitudes are stored in thousandths as they are kept in
                    ' memory.
                    If 1019 <= nVersion Then
                        i2 = 0
                        For j = 0 To 8 - 1
                            strBuf = Split(tfp.ReadLine, ",")
                            For k = 0 To 10 - 1
                                .udtFeedingCh(i2).nAmpl = CInt(strBuf(k + 1))
                                i2 += 1
                            Next
                        Next
                    Else
                        i2 = 0
                        For j = 0 To 8 - 1
                            strBuf = Split(tfp.ReadLine, ",")
                            For k = 0 To 10 - 1
                                ' Older files hold amplitudes in a unit ten times coarser: a
                                ' stored 25 becomes 250, which FGVolt reports as 0.25.
                                .udtFeedingCh(i2).nAmpl = CInt(strBuf(k + 1)) * 10
                                i2 += 1
                            Next
                        Next
                    End If

                    ' Version 1018 added the inverse amplitude and inverse enable blocks; for
                    ' older files every channel's inverse amplitude becomes 100, and inverse
                    ' enable keeps its current value.
                    If 1018 <= nVersion Then
                        i2 = 0
                        For j = 0 To 8 - 1
                            strBuf = Split(tfp.ReadLine, ",")
                            For k = 0 To 10 - 1
                                .udtFeedingCh(i2).nInvAmpl = CShort(strBuf(k + 1))
                                i2 += 1
                            Next
                        Next
                        i2 = 0
                        For j = 0 To 8 - 1
                            strBuf = Split(tfp.ReadLine, ",")
                            For k = 0 To 10 - 1
                                .udtFeedingCh(i2).bInvEnable = CBool(strBuf(k + 1))
                                i2 += 1
                            Next
                        Next
                    Else
                        For i2 = 0 To UBound(.udtFeedingCh)
                            .udtFeedingCh(i2).nInvAmpl = 100
                        Next
                    End If

                    ' Pulse enable exists from version 1020; older files leave bPlsEnable as it
                    ' already was.
                    If 1020 <= nVersion Then
                        i2 = 0
                        For j = 0 To 8 - 1
                            strBuf = Split(tfp.ReadLine, ",")
                            For k = 0 To 10 - 1
                                .udtFeedingCh(i2).bPlsEnable = CBool(strBuf(k + 1))
                                i2 += 1
                            Next
                        Next
                    End If

                    ' Pulse phase exists from version 1026; older files leave nPlsPhase as it
                    ' already was.
                    If 1026 <= nVersion Then
                        i2 = 0
                        For j = 0 To 8 - 1
                            strBuf = Split(tfp.ReadLine, ",")
                            For k = 0 To 10 - 1
                                .udtFeedingCh(i2).nPlsPhase = CShort(strBuf(k + 1))
                                i2 += 1
                            Next
                        Next
                    End If

                End With
            End With
        Next

        ' Sensor names are 6 rows of 64, a name with a comma or a quote in quotes.
        For i = 0 To 5
            ' Uses the clsHeader splitter instead of Split, so a name that WriteTo quoted keeps
            ' its embedded commas.
            strBuf = clsHeader.SplitFields(tfp.ReadLine)
            For j = 0 To 63
                mstrSensorName(i * 64 + j) = strBuf(j + 1)
            Next
        Next

        Dim nMax As Integer
        ' Version 1017 added the feeding-channels-per-sensor line and the second mapping set, so
        ' nMax makes the loop below read one set or two.
        If 1017 <= nVersion Then
            strBuf = Split(tfp.ReadLine, ",")
            mnFGchsASen = strBuf(1)
            nMax = 1
        Else
            mnFGchsASen = 1
            nMax = 0
        End If

        ' Each set is six rows of 64 entries; for older files set 1 keeps its previous contents.
        For k = 0 To nMax
            For i = 0 To 5
                strBuf = Split(tfp.ReadLine, ",")
                For j = 0 To 63
                    mnFGCh(k, i * 64 + j) = strBuf(j + 1)
                Next
            Next
        Next

        ' Bias rows exist from version 1025; older files get a bias of 0 for all 384 channels.
        If 1025 <= nVersion Then
            For i = 0 To 5
                strBuf = Split(tfp.ReadLine, ",")
                For j = 0 To 63
                    mfBias(i * 64 + j) = strBuf(j + 1)
                Next
            Next
        Else
            For i = 0 To cMaxADChs - 1
                mfBias(i) = 0
            Next
        End If

        ' The two low limits are read as raw thousandths, exactly as WriteTo wrote them.
        strBuf = Split(tfp.ReadLine, ",")
        mudtMsr.nVoltLowLimit(0) = strBuf(1)
        mudtMsr.nVoltLowLimit(1) = strBuf(2)

        If 1017 <= nVersion Then
            strBuf = Split(tfp.ReadLine, ",")
            ' The enable flag is written as -1 or 0; converting it to Boolean turns any non-zero
            ' value into True.
            mudtADLenDetermin.bEnable = CInt(strBuf(1))
            mudtADLenDetermin.nOptDist = CInt(strBuf(2))
        Else
            mudtADLenDetermin.Initialize()
        End If

        Return bResult
' An error anywhere above lands here, so the caller gets False even when the base read succeeded.
EH:
        bResult = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description,
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Return bResult
    End Function

    ''' <summary>
    ''' Writes the base fields, then for each controller a Ctrl line, one ADIF line, six Gain lines
    ''' and six FG blocks of 8 rows. Sensor names, the mapping sets, biases, low limits and
    ''' read-length settings follow. The line order must stay in step with ReadFrom, which reads by
    ''' position.
    ''' </summary>
    Friend Overrides Function WriteTo(ByRef sw As IO.StreamWriter) As Boolean
        On Error GoTo EH
        Dim i, j, k, nCntr, nADBd As Integer
        Dim strBuf As New System.Text.StringBuilder
        Dim bResult As Boolean

        bResult = MyBase.WriteTo(sw)

        sw.WriteLine("*Measurement****************************************")
        For i = 0 To UBound(mudtMeasurementDB)
            With mudtMeasurementDB(i)
                ' Written for each controller; ReadFrom discards this line.
                sw.WriteLine("Ctrl{0}", i)
                sw.WriteLine("resolution,{0},EncSel,{1},Scaler,{2},Wait,{3},TFreq,{4},ADLen,{5}",
                             .udtADIFParam.nEncoderResolution,
                             .udtADIFParam.nEncoderSelection,
                             .udtADIFParam.nEncoderScaler,
                             .udtADIFParam.nMeasurementWait,
                             .udtADIFParam.nTriggerFreeFreq,
                             .udtADIFParam.nADDataLen)

                For nADBd = 0 To UBound(.udtADBdParam)
                    With .udtADBdParam(nADBd)
                        ' One builder is reused for every row, so it must be cleared before each
                        ' row.
                        strBuf.Clear()
                        strBuf.Append(String.Format("Gain{0},", nADBd))
                        For j = 0 To UBound(.bytAmpGain)
                            strBuf.Append(.bytAmpGain(j))
                            strBuf.Append(",")
                        Next
                        ' Drops the comma left after the last value, so a row ends with its 64th
                        ' value.
                        strBuf.Remove(strBuf.Length - 1, 1)
                        sw.WriteLine(strBuf.ToString)
                    End With
                Next
                With mudtMeasurementDB(i)
                    nCntr = 0
                    For j = 0 To 8 - 1
                        strBuf.Clear()
                        strBuf.Append(String.Format("FG.Enable{0},", j))
                        For k = 0 To 10 - 1

                            ' Booleans are written as CInt values, so True is stored as -1 and
                            ' False as 0; ReadFrom's CBool turns both back.
                            strBuf.Append(CInt(.udtFeedingCh(nCntr).bEnable))
                            strBuf.Append(",")
                            nCntr += 1
                        Next
                        strBuf.Remove(strBuf.Length - 1, 1)
                        sw.WriteLine(strBuf.ToString)
                    Next
                    nCntr = 0
                    For j = 0 To 8 - 1
                        strBuf.Clear()
                        strBuf.Append(String.Format("FG.Amp{0},", j))
                        For k = 0 To 10 - 1
                            strBuf.Append(.udtFeedingCh(nCntr).nAmpl)
                            strBuf.Append(",")
                            nCntr += 1
                        Next
                        strBuf.Remove(strBuf.Length - 1, 1)
                        sw.WriteLine(strBuf.ToString)
                    Next
                    nCntr = 0
                    For j = 0 To 8 - 1
                        strBuf.Clear()
                        strBuf.Append(String.Format("FG.InvAmp{0},", j))
                        For k = 0 To 10 - 1
                            strBuf.Append(.udtFeedingCh(nCntr).nInvAmpl)
                            strBuf.Append(",")
                            nCntr += 1
                        Next
                        strBuf.Remove(strBuf.Length - 1, 1)
                        sw.WriteLine(strBuf.ToString)
                    Next
                    nCntr = 0
                    For j = 0 To 8 - 1
                        strBuf.Clear()
                        strBuf.Append(String.Format("FG.InvEnable{0},", j))
                        For k = 0 To 10 - 1
                            strBuf.Append(CInt(.udtFeedingCh(nCntr).bInvEnable))
                            strBuf.Append(",")
                            nCntr += 1
                        Next
                        strBuf.Remove(strBuf.Length - 1, 1)
                        sw.WriteLine(strBuf.ToString)
                    Next
                    nCntr = 0
                    For j = 0 To 8 - 1
                        strBuf.Clear()
                        strBuf.Append(String.Format("FG.PlsEnable{0},", j))
                        For k = 0 To 10 - 1
                            strBuf.Append(CInt(.udtFeedingCh(nCntr).bPlsEnable))
                            strBuf.Append(",")
                            nCntr += 1
                        Next
                        strBuf.Remove(strBuf.Length - 1, 1)
                        sw.WriteLine(strBuf.ToString)
                    Next
                    nCntr = 0
                    For j = 0 To 8 - 1
                        strBuf.Clear()
                        strBuf.Append(String.Format("FG.PlsPhase{0},", j))
                        For k = 0 To 10 - 1
                            strBuf.Append(.udtFeedingCh(nCntr).nPlsPhase)
                            strBuf.Append(",")
                            nCntr += 1
                        Next
                        strBuf.Remove(strBuf.Length - 1, 1)
                        sw.WriteLine(strBuf.ToString)
                    Next
                End With
            End With
            Call MyBase.WriteTo(sw)
        Next

        For i = 0 To 5
            strBuf.Clear()
            strBuf.Append(String.Format("SenName{0},", i))
            For j = 0 To 63
                ' Names go through clsHeader.Quote so that ReadFrom's SplitFields can restore
                ' names containing commas or quotes.
                strBuf.Append(clsHeader.Quote(mstrSensorName(i * 64 + j)))
                strBuf.Append(",")
            Next
            strBuf.Remove(strBuf.Length - 1, 1)
            sw.WriteLine(strBuf.ToString)
        Next

        ' Always written; ReadFrom reads it only for version 1017 or later.
        sw.WriteLine("NoOfFGchsASen,{0}", mnFGchsASen)

        ' Both mapping sets are written, and their row labels repeat the same six numbers because
        ' ReadFrom identifies the set by position.
        For k = 0 To 1
            For i = 0 To 5
                strBuf.Clear()
                strBuf.Append(String.Format("FGChOfAD{0},", i))
                For j = 0 To 63
                    strBuf.Append(mnFGCh(k, i * 64 + j))
                    strBuf.Append(",")
                Next
                strBuf.Remove(strBuf.Length - 1, 1)
                sw.WriteLine(strBuf.ToString)
            Next
        Next

        For i = 0 To 5
            strBuf.Clear()
            strBuf.Append(String.Format("Bias{0},", i))
            For j = 0 To 63
                strBuf.Append(mfBias(i * 64 + j))
                strBuf.Append(",")
            Next
            strBuf.Remove(strBuf.Length - 1, 1)
            sw.WriteLine(strBuf.ToString)
        Next

        ' The limits are written as stored whole thousandths, not as the volt values VoltLowLimit
        ' returns.
        sw.WriteLine("LowLimit,{0},{1}", mudtMsr.nVoltLowLimit(0), mudtMsr.nVoltLowLimit(1))
        ' The enable flag goes out as -1 or 0, followed by the read distance.
        sw.WriteLine("ADLenDet,{0},{1}", CInt(mudtADLenDetermin.bEnable), mudtADLenDetermin.nOptDist)

        Return bResult
EH:
        bResult = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description,
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Return bResult
    End Function

    ''' <summary>
    ''' Routes the interface call to the typed Clone so that both return the same kind of copy.
    ''' </summary>
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' MemberwiseClone copies the structure values but would leave every array shared with the
    ''' original, so each array is replaced with its own copy. Copying an array of structures
    ''' duplicates the structures, yet an array field inside them still points at the original's
    ''' array, which is why each board's gain array is copied separately.
    ''' </summary>
    Public Function Clone() As clsMeasurement
        Dim Copy As clsMeasurement
        Copy = CType(Me.MemberwiseClone, clsMeasurement)
        Copy.mudtMeasurementDB = CType(mudtMeasurementDB.Clone, typMeasurementDB())
        For i As Integer = 0 To UBound(mudtMeasurementDB)
            With Copy.mudtMeasurementDB(i)
                ' Gives the copy its own board array before replacing each board's gain array
                ' inside it.
                .udtADBdParam = CType(mudtMeasurementDB(i).udtADBdParam.Clone, typADBoardParam())
                For j As Integer = 0 To UBound(.udtADBdParam)
                    .udtADBdParam(j).bytAmpGain = CType(mudtMeasurementDB(i).udtADBdParam(j).bytAmpGain.Clone, Byte())
                Next
                ' The feeding channel structures hold only value fields, so copying their array is
                ' enough.
                If mudtMeasurementDB(i).udtFeedingCh IsNot Nothing Then
                    .udtFeedingCh = CType(mudtMeasurementDB(i).udtFeedingCh.Clone, typFeedingCh())
                End If
            End With
        Next
        Copy.mstrSensorName = CType(mstrSensorName.Clone, String())
        Copy.mnFGCh = CType(mnFGCh.Clone, Short(,))
        Copy.mfBias = CType(mfBias.Clone, Single())
        ' mudtMsr was copied by value, but its array still belongs to the original until this line
        ' replaces it.
        Copy.mudtMsr.nVoltLowLimit = CType(mudtMsr.nVoltLowLimit.Clone, Short())

        Return Copy
    End Function

    ''' <summary>
    ''' Base construction comes first, then the sensor, mapping and bias arrays are sized to 384
    ''' entries, and the controller array is sized before OnNew. OnNew reads its bound from that
    ''' array.
    ''' </summary>
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' These arrays are sized here. The measurement structures of the 8 controllers are sized
        ' by their Initialize methods, which OnNew calls.
        mstrSensorName = New String((cMaxChs * cMaxChs32) - 1) {}
        ' Two mapping sets by 384 AD channels, indices (0 to 1, 0 to 383).
        ReDim mnFGCh(cMaxFeedingADSets - 1, cMaxADChs - 1)
        ReDim mfBias(cMaxADChs - 1)
        ' Upper bound 7 gives the eight controllers that every nCtrl range check expects.
        ReDim mudtMeasurementDB(7)
        OnNew()
    End Sub
#End Region

End Class
