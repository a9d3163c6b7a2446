' Keeps the pattern-matching part of a recipe: a name-sorted, synchronized list of template waves
' and one set of false-cancel settings, written to and read from text after the base recipe's own
' data. Each nested clsTemplate owns a sample array with its matching settings and per-channel
' thresholds, and recomputes the sum, sum of squares, mean and deviation of its samples whenever
' they are replaced or edited. Each editing method pushes the current samples onto an undo stack
' before changing them, so UndoSignal can step back one edit at a time. Reading must consume lines
' in exactly the order writing produces them, and the file's version number decides which lines
' are present.
Option Explicit On
Option Strict On

Imports Foundation

<Serializable()> _
Partial Public Class clsPtnMatching
    Inherits clsRecipeBase
    Implements ICloneable

    ' Samples per row of a template's signal in the recipe file.
    Private Const cItems As Integer = 100
    ' Defaults of a template's per-channel thresholds and of the false-cancel line interval.
    Private Const cDefNGThresh As Single = 1.0F
    Private Const cDefDevThresh As Single = 1.0F
    Private Const cDefInterval As Single = 1.0F

    ''' <summary>
    ''' The numeric values of this enumeration and the next three are written to recipe and wave
    ''' files as integers and cast back on reading, so renumbering or reordering members changes how
    ''' saved files load.
    ''' </summary>
    Public Enum enuApplyTo
        DiffWave = 0
        SensorWave
        MvAvWave
    End Enum

    Public Enum enuJdg
        OpenNG = 0
        ShortNG
    End Enum

    ''' <summary>
    ''' Clear sets a template to Both.
    ''' </summary>
    Public Enum enuThreshType
        Under = 0
        Over
        Both
    End Enum

    ''' <summary>
    ''' AndOpe, AndOrOpe, OrOpe and XorOpe are the members the Exist functions test by name; Clear
    ''' sets a template to OrOpe.
    ''' </summary>
    Public Enum enuOpe
        OrOpe = 0
        AndOpe
        OrThenAndOpe
        AndThenOrOpe
        XorOpe
        AndOrOpe
    End Enum

    ''' <summary>
    ''' Settings for one AD channel; a template holds one per channel, up to clsEnvVars.cnADChsMax.
    ''' </summary>
    Private Structure typTplt
        Dim bUsed As Boolean
        Dim fNGThresh As Single
        Dim fDevThresh As Single
    End Structure


    ''' <summary>
    ''' Templates are ordered by name through CompareTo, which AddTemplate relies on. The Signal
    ''' getter hands out the live sample array, so edits made through it skip the undo stack and the
    ''' cached statistics.
    ''' </summary>
    Public Class clsTemplate
        Implements ICloneable
        Implements IComparable

#Region "Members"

        Private mbUsed As Boolean
        Private mstrName As String = ""
        ''' <summary>
        ''' Nothing means no wave; a zero-length array still counts as a signal for IsSignalValid.
        ''' </summary>
        Private mfSignal() As Single
        ''' <summary>
        ''' Holds earlier sample arrays, newest on top; Clear empties it and each clone starts with
        ''' its own empty stack.
        ''' </summary>
        Private mstkPrevSignal As New Stack
        Private mnOffset As Integer
        Private menmApplyTo As enuApplyTo
        Private menmNGType As enuJdg
        Private menmThreshType As enuThreshType
        ''' <summary>
        ''' Indexed by AD channel. WriteTo, ReadFrom, SaveWave and LoadWave address entries 0 to 383
        ''' (six rows of 64), so the array needs at least 384 entries for those loops to complete.
        ''' </summary>
        Private mudtTplt(Environment.clsEnvVars.cnADChsMax - 1) As typTplt
        Private menmOpe As enuOpe
        Private mnInterval As Short
        Private mbRvsMatching As Boolean
        ''' <summary>
        ''' Saved under the file key IsltTh, not under its property name.
        ''' </summary>
        Private mfStrkThresh As Single
        Private menmSenType As clsScan.enuSensorType

        ''' <summary>
        ''' Cached sum and sum of squares of the samples, set only by CalcSigma; together with
        ''' mfStdDev and mfAvrg they stop matching the samples if the array changes without a
        ''' following CalcSigma.
        ''' </summary>
        Private mdSigmaX, mdSigmaX2 As Double
        Private mfStdDev As Single
        Private mfAvrg As Single

#End Region

#Region "Properties"

        Property Used() As Boolean
            Get
                Used = mbUsed
            End Get
            Set(ByVal value As Boolean)
                mbUsed = value
            End Set
        End Property

        Property Name() As String
            Get
                Name = mstrName
            End Get
            Set(ByVal value As String)
                mstrName = value
            End Set
        End Property

        ''' <summary>
        ''' True for any non-Nothing array, including a zero-length one, so the editing methods'
        ''' guard does not rule out an empty wave.
        ''' </summary>
        ReadOnly Property IsSignalValid() As Boolean
            Get
                If mfSignal Is Nothing Then
                    IsSignalValid = False
                Else
                    IsSignalValid = True
                End If
            End Get
        End Property

        ReadOnly Property NoOfSignal() As Integer
            Get
                If mfSignal IsNot Nothing Then
                    NoOfSignal = mfSignal.Length
                Else
                    NoOfSignal = 0
                End If
            End Get
        End Property

        ''' <summary>
        ''' The getter returns the array itself, not a copy. The setter pushes the old array object
        ''' onto the undo stack, which needs no copy because the field is then pointed at the new
        ''' array, and recomputes the statistics.
        ''' </summary>
        Property Signal() As Single()
            Get
                Signal = mfSignal
            End Get

            Set(ByVal value() As Single)
                If mfSignal IsNot Nothing Then
                    mstkPrevSignal.Push(mfSignal)
                End If
                mfSignal = value
                CalcSigma()
            End Set
        End Property

        Property Offset() As Integer
            Get
                Offset = mnOffset
            End Get
            Set(ByVal value As Integer)
                mnOffset = value
            End Set
        End Property

        ''' <summary>
        ''' Example with 101 samples (upper bound 100) and pitch 10: the centre lies at 100 / 2 * 10
        ''' = 500, so an offset of 530 gives (530 - 500) / 10 = 3, and 485 gives -1.5, rounded away
        ''' from zero to -2. Raises an error when there is no signal.
        ''' </summary>
        Default ReadOnly Property IndexFromCenter(ByVal nSP As Integer) As Integer
            Get
                ' The offset from the wave's centre, in samples of pitch nSP
                IndexFromCenter = CInt(Math.Round((CSng(mnOffset) - CSng(UBound(mfSignal)) / 2.0 * CSng(nSP)) / CSng(nSP), MidpointRounding.AwayFromZero))
            End Get
        End Property

        ReadOnly Property WaveDir(ByVal nSP As Integer) As Integer
            Get
                ' Gives 1 when the sample at the offset, converted to a sample index, is at or
                ' above the mean and -1 when it is below. Example: offset 25 at pitch 10 gives
                ' 2.5, rounded away from zero to index 3. The index must fall inside the signal,
                ' and the mean is only as current as the last CalcSigma on two or more samples.
                Dim nIdx As Integer
                '	½•½ÊŒü‚ğŒvZ
                nIdx = CInt(Math.Round(CSng(mnOffset) / CSng(nSP), MidpointRounding.AwayFromZero))
                If mfAvrg <= mfSignal(nIdx) Then
                    WaveDir = 1
                Else
                    WaveDir = -1
                End If
            End Get
        End Property

        Property ApplyTo() As enuApplyTo
            Get
                ApplyTo = menmApplyTo
            End Get
            Set(ByVal value As enuApplyTo)
                menmApplyTo = value
            End Set
        End Property

        Property NGType() As enuJdg
            Get
                NGType = menmNGType
            End Get
            Set(ByVal value As enuJdg)
                menmNGType = value
            End Set
        End Property

        ''' <summary>
        ''' Per-channel on/off flag; nIdx must lie within the channel array.
        ''' </summary>
        Property AppliedAD(ByVal nIdx As Integer) As Boolean
            Get
                AppliedAD = mudtTplt(nIdx).bUsed
            End Get
            Set(ByVal value As Boolean)
                mudtTplt(nIdx).bUsed = value
            End Set
        End Property

        ''' <summary>
        ''' Reading gives channel 0's value; writing sets every channel to the same value,
        ''' overwriting any per-channel thresholds.
        ''' </summary>
        Property NGThresh() As Single
            Get
                NGThresh = mudtTplt(0).fNGThresh
            End Get
            Set(ByVal value As Single)
                Dim nIdx As Integer
                For nIdx = 0 To UBound(mudtTplt)
                    mudtTplt(nIdx).fNGThresh = value
                Next
            End Set
        End Property

        Property NGThresh(ByVal nIdx As Integer) As Single
            Get
                NGThresh = mudtTplt(nIdx).fNGThresh
            End Get
            Set(ByVal value As Single)
                mudtTplt(nIdx).fNGThresh = value
            End Set
        End Property

        ''' <summary>
        ''' Same pattern as NGThresh: channel 0 on read, all channels on write.
        ''' </summary>
        Property DevThresh() As Single
            Get
                DevThresh = mudtTplt(0).fDevThresh
            End Get
            Set(ByVal value As Single)
                Dim nIdx As Integer
                For nIdx = 0 To UBound(mudtTplt)
                    mudtTplt(nIdx).fDevThresh = value
                Next
            End Set
        End Property

        Property DevThresh(ByVal nIdx As Integer) As Single
            Get
                DevThresh = mudtTplt(nIdx).fDevThresh
            End Get
            Set(ByVal value As Single)
                mudtTplt(nIdx).fDevThresh = value
            End Set
        End Property

        Property Operation() As enuOpe
            Get
                Operation = menmOpe
            End Get
            Set(ByVal value As enuOpe)
                menmOpe = value
            End Set
        End Property

        Property ThreshType() As enuThreshType
            Get
                ThreshType = menmThreshType
            End Get
            Set(ByVal value As enuThreshType)
                menmThreshType = value
            End Set
        End Property

        Property Interval() As Short
            Get
                Interval = mnInterval
            End Get
            Set(ByVal value As Short)
                mnInterval = value
            End Set
        End Property

        Property RvsMatching() As Boolean
            Get
                RvsMatching = mbRvsMatching
            End Get
            Set(ByVal value As Boolean)
                mbRvsMatching = value
            End Set
        End Property

        Property StrkThresh() As Single
            Get
                StrkThresh = mfStrkThresh
            End Get
            Set(ByVal value As Single)
                mfStrkThresh = value
            End Set
        End Property

        Property SenType() As clsScan.enuSensorType
            Get
                SenType = menmSenType
            End Get
            Set(ByVal value As clsScan.enuSensorType)
                menmSenType = value
            End Set
        End Property

        ''' <summary>
        ''' Sum of the samples from the last CalcSigma; 0 when there is no signal.
        ''' </summary>
        ReadOnly Property Sigma() As Double
            Get
                Sigma = mdSigmaX
            End Get
        End Property

        ReadOnly Property Sigma2() As Double
            Get
                Sigma2 = mdSigmaX2
            End Get
        End Property

        ''' <summary>
        ''' 0 when there are fewer than two samples; otherwise the value left by CalcAverageAndDev
        ''' in CalcSigma.
        ''' </summary>
        ReadOnly Property StdDev() As Single
            Get
                StdDev = mfStdDev
            End Get
        End Property

        ReadOnly Property Avrg() As Single
            Get
                Avrg = mfAvrg
            End Get
        End Property

        ''' <summary>
        ''' True while at least one earlier sample array is stacked; false after Clear and in a
        ''' fresh clone.
        ''' </summary>
        ReadOnly Property CanUndo() As Boolean
            Get
                If 0 < mstkPrevSignal.Count Then
                    CanUndo = True
                Else
                    CanUndo = False
                End If
            End Get
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' Puts back the most recently pushed array and recomputes the statistics; each call undoes
        ''' one step, and with an empty stack nothing happens.
        ''' </summary>
        Sub UndoSignal()
            If 0 < mstkPrevSignal.Count Then
                mfSignal = CType(mstkPrevSignal.Pop(), Single())
                CalcSigma()
            End If
        End Sub
        ''' <summary>
        ''' Starts from the defaults set by Clear; ReadFrom then fills the template from its file
        ''' block.
        ''' </summary>
        Friend Sub New()
            MyBase.New()
            Clear()
        End Sub
        'Constructor
        Public Sub New( _
            ByVal bUsed As Boolean, _
            ByRef strName As String, _
            ByRef fSignal() As Single, _
            ByVal nOffset As Integer, _
            ByVal enmApplyTo As enuApplyTo, _
            ByVal enmNGType As enuJdg, _
            ByVal fNGThresh As Single, _
            ByVal enmThreshType As enuThreshType, _
            ByVal fDevThresh As Single, _
            ByVal enmOpe As enuOpe, _
            ByVal nIntvl As Short, _
            ByVal bRvsMatching As Boolean, _
            ByVal fStrkThresh As Single, _
            ByVal enmSenType As clsScan.enuSensorType)

            MyBase.New()
            Dim nIdx As Integer
            Clear()

            mbUsed = bUsed
            ' Unlike Clear, which turns every channel off, this constructor turns every channel on
            ' and gives each the same NG and deviation thresholds.
            For nIdx = 0 To UBound(mudtTplt)
                mudtTplt(nIdx).bUsed = True
                mudtTplt(nIdx).fNGThresh = fNGThresh
                mudtTplt(nIdx).fDevThresh = fDevThresh
            Next

            mstrName = strName
            ' The caller's array is kept, not copied, so later changes the caller makes to it
            ' reach this template without updating the statistics.
            mfSignal = fSignal
            mnOffset = nOffset

            menmApplyTo = enmApplyTo
            menmNGType = enmNGType
            menmThreshType = enmThreshType
            menmOpe = enmOpe
            mnInterval = nIntvl
            mbRvsMatching = bRvsMatching
            mfStrkThresh = fStrkThresh
            menmSenType = enmSenType

            CalcSigma()
        End Sub
        ''' <summary>
        ''' Brings the cached statistics in line with the current samples; the methods that replace
        ''' or edit mfSignal call it afterwards.
        ''' </summary>
        Private Sub CalcSigma()
            Dim dSum As Double
            Dim nIdx As Integer

            ' The sums are reset first so a template without a signal reports 0 for both.
            mdSigmaX = 0
            mdSigmaX2 = 0

            If mfSignal Is Nothing Then
                Exit Sub
            End If

            dSum = 0.0
            For nIdx = 0 To UBound(mfSignal)
                dSum += mfSignal(nIdx)
            Next
            mdSigmaX = dSum

            dSum = 0.0
            For nIdx = 0 To UBound(mfSignal)
                dSum += (mfSignal(nIdx)) ^ 2
            Next
            mdSigmaX2 = dSum

            ' With zero or one sample the deviation stays 0 and the mean keeps whatever value it
            ' had before, because CalcAverageAndDev is not reached. Example: samples 1, 2 and 3
            ' give a sum of 6 and a sum of squares of 14.
            mfStdDev = 0
            If mfSignal.Length <= 1 Then
                Exit Sub
            End If

            mfAvrg = CalcAverageAndDev(mfSignal(0), 0, mfSignal.Length, mfStdDev)

        End Sub

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' Produces an independent copy: MemberwiseClone shares the arrays, so the signal and the
        ''' channel settings are cloned separately.
        ''' </summary>
        Function Clone() As clsTemplate
            Dim objClone As clsTemplate

            objClone = CType(MemberwiseClone(), clsTemplate)
            If mfSignal IsNot Nothing Then
                objClone.mfSignal = CType(mfSignal.Clone(), Single())
            End If
            ' The copy gets an empty undo stack of its own, so undoing on one template never pops
            ' the other's history.
            objClone.mstkPrevSignal = New Stack
            If mudtTplt IsNot Nothing Then
                objClone.mudtTplt = CType(mudtTplt.Clone(), typTplt())
            End If

            Return objClone

        End Function

        ''' <summary>
        ''' Orders templates by name alone, using String.CompareTo's culture-sensitive comparison;
        ''' AddTemplate's binary search depends on this order, and two templates with the same name
        ''' compare as equal. obj must be a clsTemplate or the cast raises an error.
        ''' </summary>
        Friend Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim objTmplt As clsTemplate
            Dim nResult As Integer
            objTmplt = CType(obj, clsTemplate)

            nResult = mstrName.CompareTo(objTmplt.Name)

            Return nResult

        End Function

        ''' <summary>
        ''' Writes one template block in the order ReadFrom reads it back: thirteen key lines, six
        ''' rows each of channel flags, NG thresholds and deviation thresholds, the sample count,
        ''' then the samples. Returns True on success; on an error it returns False and shows a
        ''' message, and the lines already written stay in the stream.
        ''' </summary>
        Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
            On Error GoTo ErrHandler
            Dim sb As New System.Text.StringBuilder
            Dim nIdx As Integer
            Dim nPos As Integer
            Dim nIdxItems As Integer

            sw.WriteLine("Name,{0}", mstrName)
            ' Booleans go out through CInt, True as -1 and False as 0; the readers take them back
            ' through CBool or a non-zero test.
            sw.WriteLine("Used,{0}", CInt(mbUsed))
            sw.WriteLine("Offset,{0}", mnOffset)
            sw.WriteLine("ApplyTo,{0}", CInt(menmApplyTo))
            sw.WriteLine("NGType,{0}", CInt(menmNGType))
            ' Only channel 0's thresholds go on these single lines; readers of version 1013 or
            ' later use the per-channel rows instead.
            sw.WriteLine("NGThresh,{0}", mudtTplt(0).fNGThresh)
            sw.WriteLine("ThreshType,{0}", CInt(menmThreshType))
            sw.WriteLine("DevThresh,{0}", mudtTplt(0).fDevThresh)
            sw.WriteLine("Ope,{0}", CInt(menmOpe))
            sw.WriteLine("Intvl,{0}", mnInterval)
            sw.WriteLine("Rvs,{0}", CInt(mbRvsMatching))
            sw.WriteLine("IsltTh,{0}", mfStrkThresh)
            sw.WriteLine("SenType,{0}", CInt(menmSenType))

            nPos = 0
            ' Each row starts with a label such as Used0 and holds 64 channel values, and nPos
            ' carries on from row to row, so the six rows cover channels 0 to 383 in order. The
            ' trailing comma is removed before the row is written.
            For nIdx = 0 To 5
                sb.Clear()
                sb.Append(String.Format("Used{0},", nIdx))
                For nIdxItems = 0 To 63
                    sb.Append(CInt(mudtTplt(nPos).bUsed))
                    sb.Append(",")
                    nPos += 1
                Next
                sb.Remove(sb.Length - 1, 1)
                sw.WriteLine(sb.ToString)
            Next

            nPos = 0
            For nIdx = 0 To 5
                sb.Clear()
                sb.Append(String.Format("NGThresh{0},", nIdx))
                For nIdxItems = 0 To 63
                    sb.Append(mudtTplt(nPos).fNGThresh)
                    sb.Append(",")
                    nPos += 1
                Next
                sb.Remove(sb.Length - 1, 1)
                sw.WriteLine(sb.ToString)
            Next

            nPos = 0
            For nIdx = 0 To 5
                sb.Clear()
                sb.Append(String.Format("DevThresh{0},", nIdx))
                For nIdxItems = 0 To 63
                    sb.Append(mudtTplt(nPos).fDevThresh)
                    sb.Append(",")
                    nPos += 1
                Next
                sb.Remove(sb.Length - 1, 1)
                sw.WriteLine(sb.ToString)
            Next

            ' With no signal only a zero count is written, which ReadFrom turns back into Nothing.
            If mfSignal IsNot Nothing Then
                sw.WriteLine("SignalLen,{0}", mfSignal.Length)
                nPos = 0
                ' Full rows hold cItems samples each; the rest goes on a last, shorter row.
                ' Example with 100 per row: 250 samples give two full rows and one of 50.
                For nIdx = 0 To mfSignal.Length \ cItems - 1
                    sb.Clear()
                    For nIdxItems = 0 To cItems - 1
                        sb.Append(mfSignal(nPos).ToString)
                        sb.Append(",")
                        nPos += 1
                    Next
                    sb.Remove(sb.Length - 1, 1)
                    sw.WriteLine(sb.ToString)
                Next
                sb.Clear()
                For nIdxItems = 0 To (mfSignal.Length Mod cItems) - 1
                    sb.Append(mfSignal(nPos).ToString)
                    sb.Append(",")
                    nPos += 1
                Next
                ' The remainder row is written only when there is a remainder; 200 samples give
                ' two full rows and nothing more.
                If 0 < sb.Length Then
                    sb.Remove(sb.Length - 1, 1)
                    sw.WriteLine(sb.ToString)
                End If
            Else
                sw.WriteLine("SignalLen,{0}", 0)
            End If

            Return True
ErrHandler:
            WriteTo = False
            Call clsUtility.MyMsgBox(Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, "GX-7", MsgBoxStyle.OkOnly)
        End Function

        ''' <summary>
        ''' Builds a template from one block written by WriteTo, reading line by line from the
        ''' shared reader, so it consumes exactly its own block and leaves the reader at the next
        ''' one. Each value is the field after the key, and the key itself is not checked. When a
        ''' line cannot be parsed it shows a message and returns Nothing.
        ''' </summary>
        Public Shared Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As clsTemplate
            On Error GoTo ErrHandler
            Dim objTmplt As New clsTemplate
            Dim nIdx As Integer
            Dim nLen As Integer
            Dim nSecIdx As Integer
            Dim nPos As Integer
            Dim saTextLine() As String
            Dim fDevThresh As Single
            Dim fNGThresh As Single

            With objTmplt
                .Clear()
                ' At most 2 fields, so a comma in the name stays in it.
                saTextLine = Split(tfp.ReadLine, ",", 2)
                .mstrName = saTextLine(1)
                saTextLine = Split(tfp.ReadLine, ",", -1)
                .mbUsed = CBool(saTextLine(1))
                saTextLine = Split(tfp.ReadLine, ",", -1)
                .mnOffset = CInt(saTextLine(1))
                saTextLine = Split(tfp.ReadLine, ",", -1)
                .menmApplyTo = CType(CInt(saTextLine(1)), enuApplyTo)
                saTextLine = Split(tfp.ReadLine, ",", -1)
                .menmNGType = CType(CInt(saTextLine(1)), enuJdg)
                saTextLine = Split(tfp.ReadLine, ",", -1)
                ' The single-value thresholds are held aside and used only for files older than
                ' version 1013.
                fNGThresh = CSng(saTextLine(1))
                saTextLine = Split(tfp.ReadLine, ",", -1)
                .menmThreshType = CType(CInt(saTextLine(1)), enuThreshType)
                saTextLine = Split(tfp.ReadLine, ",", -1)
                fDevThresh = CSng(saTextLine(1))
                saTextLine = Split(tfp.ReadLine, ",", -1)
                .menmOpe = CType(CInt(saTextLine(1)), enuOpe)
                saTextLine = Split(tfp.ReadLine, ",", -1)
                .mnInterval = CShort(CInt(saTextLine(1)))
                ' Lines appear by version: Rvs from 1014, IsltTh from 1015 and SenType from 1016;
                ' older files leave these at Clear's defaults of reverse matching on, 8.0 and OS.
                If 1014 <= nVersion Then
                    saTextLine = Split(tfp.ReadLine, ",", -1)
                    .mbRvsMatching = (CInt(saTextLine(1)) <> 0)
                    If 1015 <= nVersion Then
                        saTextLine = Split(tfp.ReadLine, ",", -1)
                        .mfStrkThresh = CSng(saTextLine(1))
                    End If
                    If 1016 <= nVersion Then
                        saTextLine = Split(tfp.ReadLine, ",", -1)
                        .menmSenType = CType(CInt(saTextLine(1)), clsScan.enuSensorType)
                    End If
                End If

                ' From version 1013 the file holds the per-channel rows; field 0 of each row is
                ' its label, so values start at field 1, and a row with fewer than 64 values
                ' raises an error.
                If 1013 <= nVersion Then
                    nPos = 0
                    For nSecIdx = 0 To 5
                        saTextLine = Split(tfp.ReadLine, ",", -1)
                        For nIdx = 1 To 64
                            .mudtTplt(nPos).bUsed = CBool(saTextLine(nIdx))
                            nPos += 1
                        Next
                    Next

                    nPos = 0
                    For nSecIdx = 0 To 5
                        saTextLine = Split(tfp.ReadLine, ",", -1)
                        For nIdx = 1 To 64
                            .mudtTplt(nPos).fNGThresh = CSng(saTextLine(nIdx))
                            nPos += 1
                        Next
                    Next

                    nPos = 0
                    For nSecIdx = 0 To 5
                        saTextLine = Split(tfp.ReadLine, ",", -1)
                        For nIdx = 1 To 64
                            .mudtTplt(nPos).fDevThresh = CSng(saTextLine(nIdx))
                            nPos += 1
                        Next
                    Next
                Else
                    ' Older files hold one threshold pair for the whole template, so every channel
                    ' is switched on and given that pair.
                    For nSecIdx = 0 To UBound(.mudtTplt)
                        .mudtTplt(nSecIdx).bUsed = True
                        .mudtTplt(nSecIdx).fNGThresh = fNGThresh
                        .mudtTplt(nSecIdx).fDevThresh = fDevThresh
                    Next
                End If

                saTextLine = Split(tfp.ReadLine, ",", -1)
                nLen = CInt(saTextLine(1))
                ' Rows may hold any number of values; reading goes on row by row until nLen
                ' samples are filled. A row running past nLen raises an index error and a
                ' shortfall reads into the next block, so row sizes must add up to the count
                ' exactly, as 100, 100 and 50 do for 250.
                If 0 < nLen Then
                    ReDim .mfSignal(nLen - 1)
                    nIdx = 0
                    Do
                        saTextLine = Split(tfp.ReadLine, ",", -1)
                        For nPos = 0 To UBound(saTextLine)
                            .mfSignal(nIdx) = CSng(saTextLine(nPos))
                            nIdx += 1
                        Next
                        If nLen <= nIdx Then Exit Do
                    Loop
                    ' Statistics are computed only for a non-empty wave; a zero count leaves them
                    ' as Clear set them.
                    .CalcSigma()
                Else
                    .mfSignal = Nothing
                End If
            End With

            Return objTmplt
ErrHandler:
            ReadFrom = Nothing
            MsgBox("clsTemplate.ReadFrom[" & Err.Number & "]" & Err.Description, MsgBoxStyle.OkOnly, My.Application.Info.Title)
        End Function

        ''' <summary>
        ''' Resets every setting to its default: empty name, template off, no signal and no undo
        ''' history, offset 0, ApplyTo DiffWave, NGType OpenNG, ThreshType Both, Operation OrOpe,
        ''' all channels off at threshold 1.0, interval 1, reverse matching on, StrkThresh 8.0 and
        ''' sensor type OS. The mean and deviation are left as they were.
        ''' </summary>
        Private Sub Clear()
            Dim nIdx As Integer

            mstrName = ""
            mbUsed = False
            mfSignal = Nothing
            mstkPrevSignal.Clear()
            mnOffset = 0

            menmApplyTo = enuApplyTo.DiffWave
            menmNGType = enuJdg.OpenNG
            menmThreshType = enuThreshType.Both
            menmOpe = enuOpe.OrOpe
            For nIdx = 0 To UBound(mudtTplt)
                mudtTplt(nIdx).bUsed = False
                mudtTplt(nIdx).fNGThresh = cDefNGThresh
                mudtTplt(nIdx).fDevThresh = cDefDevThresh
            Next
            mnInterval = 1
            mbRvsMatching = True
            mfStrkThresh = 8.0
            menmSenType = clsScan.enuSensorType.OS

            mdSigmaX = 0
            mdSigmaX2 = 0
        End Sub
        '   ƒOƒ‰ƒtˆÚ“®
        Public Sub ChangeDeviation(ByVal fDev As Single)
            On Error GoTo ErrHandler
            Dim dRate As Double
            Dim dAverage As Double
            Dim nIdx As Integer

            ' Scales the samples about the current mean so their deviation becomes fDev: each
            ' sample's distance from the mean is multiplied by fDev / StdDev. Example: mean 10,
            ' deviation 2 and fDev 4 give a factor of 2, so 12 becomes 14 and 9 becomes 8. Relies
            ' on StdDev and Avrg from the last CalcSigma.
            dRate = CDbl(fDev) / mfStdDev
            dAverage = mfAvrg

            If Not (IsSignalValid) Then Exit Sub

            mstkPrevSignal.Push(mfSignal.Clone)

            For nIdx = 0 To UBound(mfSignal)
                mfSignal(nIdx) = CSng((mfSignal(nIdx) - dAverage) * dRate + dAverage)
            Next

            CalcSigma()
            Exit Sub
ErrHandler:
            MsgBox(Me.GetType.ToString & ".ChangeDeviation[" & Err.Number & "]" & Err.Description, MsgBoxStyle.OkOnly, "Error")
        End Sub
        '   •½‹Ïˆ—ˆÚ“®
        Public Sub ChangeAverage(ByVal fAvrg As Single)
            On Error GoTo ErrHandler
            Dim dCurAve As Double
            Dim dNewAve As Double
            Dim nIdx As Integer
            ' Moves every sample by the same amount so the mean becomes fAvrg while shape and
            ' deviation stay the same. Example: mean 10 and fAvrg 12 add 2 to each sample.
            dCurAve = mfAvrg
            dNewAve = fAvrg

            If Not (IsSignalValid) Then Exit Sub

            mstkPrevSignal.Push(mfSignal.Clone)

            For nIdx = 0 To UBound(mfSignal)
                mfSignal(nIdx) = CSng(mfSignal(nIdx) - dCurAve + dNewAve)
            Next

            Call CalcSigma()
            Exit Sub
ErrHandler:
            MsgBox(Me.GetType.ToString & ".ChangeAverage[" & Err.Number & "]" & Err.Description, MsgBoxStyle.OkOnly, "Error")
        End Sub
        '   N‚©‚µ
        Public Sub Smoothing(ByVal nPoints As Integer)
            On Error GoTo ErrHandler

            If Not (IsSignalValid) Then Exit Sub

            mstkPrevSignal.Push(mfSignal.Clone)

            ' The array is passed through its first element and its length, with nPoints narrowed
            ' to Short, so a value above 32767 raises an overflow that the handler reports after
            ' the copy has already been pushed.
            IdoHeikinRev2(mfSignal(0), mfSignal.Length, CShort(nPoints), 2)

            Call CalcSigma()
            Exit Sub
ErrHandler:
            MsgBox(Me.GetType.ToString & ".Smoothing[" & Err.Number & "]" & Err.Description, MsgBoxStyle.OkOnly, "Error")
        End Sub
        '   ˆÚ“®
        Public Sub Shift(ByVal nDistance As Integer, ByVal nSP As Integer)
            On Error GoTo ErrHandler
            Dim nNewDistance As Integer
            Dim nDestIdx As Integer
            Dim nSrcIdx As Integer

            ' nDistance is in position units and becomes whole samples at pitch nSP. Example: 25
            ' at pitch 10 gives 2.5, rounded away from zero to 3. A distance that rounds to 0
            ' changes nothing but still pushes a copy onto the undo stack.
            nNewDistance = CInt(Math.Round(CSng(nDistance) / CSng(nSP), MidpointRounding.AwayFromZero))
            If IsSignalValid = False Then Exit Sub

            mstkPrevSignal.Push(mfSignal.Clone)

            '	‚³‚ç‚É”jŠü‚ğ–hŒÀ?‚·‚é‚É‚Í‚Ç‚¤‚·‚é‚Æ—Ç‚¢‚¾‚Ë
            If 0 < nNewDistance Then
                '	Œãë‚è
                '	‚Â‚Ü‚èê‡‚¶‚å
                '	^‚ñ’†‚ª––”ö‚ğxˆÚ“®‚·‚é‚Ì‚Å‚ ‚Á‚½‚ç–ß‚»‚¤‚æ
                nDestIdx = UBound(mfSignal)

                ' Copies from the end backwards so no sample is overwritten before it has moved.
                ' Example: a, b, c, d, e shifted by 2 becomes a, a, a, b, c, the front repeating
                ' the old first sample and the last two dropping off. The rounded distance must be
                ' smaller than the sample count, or the fill step indexes past the array.
                For nSrcIdx = UBound(mfSignal) - nNewDistance To 0 Step -1
                    mfSignal(nDestIdx) = mfSignal(nSrcIdx)
                    nDestIdx -= 1
                Next

                For nDestIdx = 0 To nNewDistance - 1
                    mfSignal(nDestIdx) = mfSignal(nNewDistance)
                Next

                CalcSigma()
                ' Offset follows the samples: a shift of 3 at pitch 10 adds 30.
                mnOffset = mnOffset + nNewDistance * nSP
            ElseIf nNewDistance < 0 Then
                nNewDistance = Math.Abs(nNewDistance)
                '	ì‚è
                nDestIdx = 0
                ' Copies forward for a shift towards the start: a, b, c, d, e shifted by -2
                ' becomes c, d, e, e, e, the tail repeating the last remaining sample.
                For nSrcIdx = nNewDistance To UBound(mfSignal)
                    mfSignal(nDestIdx) = mfSignal(nSrcIdx)
                    nDestIdx += 1
                Next
                For nSrcIdx = UBound(mfSignal) - nNewDistance + 1 To UBound(mfSignal)
                    mfSignal(nSrcIdx) = mfSignal(UBound(mfSignal) - nNewDistance)
                Next
                CalcSigma()
                ' nNewDistance is positive here after Math.Abs, so the offset falls by the shift
                ' times the pitch.
                mnOffset = mnOffset - nNewDistance * nSP
            End If
            Exit Sub
ErrHandler:
            MsgBox(Me.GetType.ToString & ".Shift[" & Err.Number & "]" & Err.Description, MsgBoxStyle.OkOnly, "Error")
        End Sub
        '   —LŒü«—â
        Public Sub RemoveLeaning()
            On Error GoTo ErrHandler
            Dim nIdx As Integer
            Dim dDgr As Double
            Dim dAdd As Double


            If IsSignalValid = False Then Exit Sub

            mstkPrevSignal.Push(mfSignal.Clone)

            ' Removes the straight-line trend between the first and last samples, holding the
            ' first sample fixed and bringing the last to its level. Example: 0, 2, 4, 7 loses 7 /
            ' 3 per step and becomes 0, -0.33, -0.67, 0. With one sample the loop does not run and
            ' the values stay.
            dDgr = CDbl(mfSignal(UBound(mfSignal)) - mfSignal(0))
            dAdd = dDgr / (mfSignal.Length - 1)
            For nIdx = 1 To UBound(mfSignal)
                mfSignal(nIdx) = CSng(mfSignal(nIdx) - dAdd * nIdx)
            Next

            CalcSigma()
            Exit Sub
ErrHandler:
            MsgBox(Me.GetType.ToString & ".RemoveLeaning[" & Err.Number & "]" & Err.Description, MsgBoxStyle.OkOnly, "Error")
        End Sub

        ''' <summary>
        ''' Trims or pads the wave to nWidth / nSP samples, rounded away from zero, and moves Offset
        ''' by the samples removed or added in front so it still refers to the same sample. Equal
        ''' lengths change nothing but still push a copy.
        ''' </summary>
        Public Sub ChangeWidth(ByVal nWidth As Integer, ByVal nSP As Integer)
            On Error GoTo ErrHandler
            Dim nNewNoOfSignal As Integer
            Dim nOffSet As Integer, nSrcIdx As Integer, nDestIdx As Integer
            Dim fSignal() As Single
            nNewNoOfSignal = CInt(Math.Round(CSng(nWidth) / CSng(nSP), MidpointRounding.AwayFromZero))

            If Not (IsSignalValid) Then Exit Sub

            mstkPrevSignal.Push(mfSignal.Clone)


            ' Shrinking drops (old - new) \ 2 samples from the front and the rest from the end.
            ' Example: 10 samples to 7 drops 1 in front and 2 at the end, keeping old samples 1 to
            ' 7, and Offset falls by one pitch.
            If nNewNoOfSignal < mfSignal.Length Then
                nOffSet = (mfSignal.Length - nNewNoOfSignal) \ 2
                nDestIdx = 0
                For nSrcIdx = nOffSet To UBound(mfSignal)
                    mfSignal(nDestIdx) = mfSignal(nSrcIdx)
                    nDestIdx += 1
                Next
                ReDim Preserve mfSignal(nNewNoOfSignal - 1)

                CalcSigma()
                mnOffset = mnOffset - nOffSet * nSP
            ElseIf mfSignal.Length < nNewNoOfSignal Then
                ' Growing puts (new - old) \ 2 copies of the first sample in front and fills the
                ' rest at the end with the last sample. Example: 6 samples to 9 give one leading
                ' copy and two trailing, and Offset rises by one pitch.
                nOffSet = (nNewNoOfSignal - mfSignal.Length) \ 2
                ReDim fSignal(nNewNoOfSignal - 1)

                nSrcIdx = nOffSet
                For nDestIdx = 0 To UBound(mfSignal)
                    fSignal(nSrcIdx) = mfSignal(nDestIdx)
                    nSrcIdx += 1
                Next
                For nDestIdx = nSrcIdx To UBound(fSignal)
                    fSignal(nDestIdx) = mfSignal(UBound(mfSignal))
                Next
                For nDestIdx = 0 To nOffSet - 1
                    fSignal(nDestIdx) = mfSignal(0)
                Next
                mfSignal = fSignal

                CalcSigma()
                mnOffset = mnOffset + nOffSet * nSP
            End If
            Exit Sub
ErrHandler:
            MsgBox(Me.GetType.ToString & ".ChangeWidth[" & Err.Number & "]" & Err.Description, MsgBoxStyle.OkOnly, "Error")
        End Sub

        ''' <summary>
        ''' Replaces this template's settings and samples with a file written by SaveWave; when the
        ''' file does not exist nothing changes. Unlike ReadFrom it expects no single-threshold
        ''' lines, no version gates and one sample per line.
        ''' </summary>
        Public Sub LoadWave(ByRef strPath As String)
            On Error GoTo ErrHandler
            Dim nLen As Integer
            Dim nIdx As Integer
            Dim nSecIdx As Integer
            Dim nPos As Integer
            Dim saTextLine() As String
            Dim fSignal As New List(Of Single)
            ' Kept so the thread's culture can be restored both after reading and in the error
            ' handler.
            Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

            If Not (System.IO.File.Exists(strPath)) Then Exit Sub
            ' Numbers are read as SaveWave writes them, with a period.
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture

            '	ƒeƒLƒXƒgƒtƒ@ƒCƒ‹‚Ì“Ç‚İ‚İ
            Using tfp As New Microsoft.VisualBasic.FileIO.TextFieldParser(strPath)
                ' ReadLine returns whole raw lines, so the delimiter settings play no part; each
                ' line is split by hand as in ReadFrom.
                tfp.TextFieldType = FileIO.FieldType.Delimited
                tfp.Delimiters = New String() {","}
                ' Settings are stored as each line is read, so a failure part way through leaves
                ' the earlier ones replaced while the samples and undo stack stay as they were.
                saTextLine = Split(tfp.ReadLine, ",", 2)
                mstrName = saTextLine(1)
                saTextLine = Split(tfp.ReadLine, ",", -1)
                mbUsed = CBool(saTextLine(1))
                saTextLine = Split(tfp.ReadLine, ",", -1)
                mnOffset = CInt(saTextLine(1))
                saTextLine = Split(tfp.ReadLine, ",", -1)
                menmApplyTo = CType(CInt(saTextLine(1)), enuApplyTo)
                saTextLine = Split(tfp.ReadLine, ",", -1)
                menmNGType = CType(CInt(saTextLine(1)), enuJdg)
                saTextLine = Split(tfp.ReadLine, ",", -1)
                menmThreshType = CType(CInt(saTextLine(1)), enuThreshType)
                saTextLine = Split(tfp.ReadLine, ",", -1)
                menmOpe = CType(CInt(saTextLine(1)), enuOpe)
                saTextLine = Split(tfp.ReadLine, ",", -1)
                mnInterval = CShort(CInt(saTextLine(1)))
                saTextLine = Split(tfp.ReadLine, ",", -1)
                mbRvsMatching = (CInt(saTextLine(1)) <> 0)
                saTextLine = Split(tfp.ReadLine, ",", -1)
                mfStrkThresh = CSng(saTextLine(1))
                saTextLine = Split(tfp.ReadLine, ",", -1)
                menmSenType = CType(CInt(saTextLine(1)), clsScan.enuSensorType)

                nPos = 0
                For nSecIdx = 0 To 5
                    saTextLine = Split(tfp.ReadLine, ",", -1)
                    For nIdx = 1 To 64
                        mudtTplt(nPos).bUsed = CBool(saTextLine(nIdx))
                        nPos += 1
                    Next
                Next

                '	ƒeƒŠƒgƒŠ’l
                nPos = 0
                For nSecIdx = 0 To 5
                    saTextLine = Split(tfp.ReadLine, ",", -1)
                    For nIdx = 1 To 64
                        mudtTplt(nPos).fNGThresh = CSng(saTextLine(nIdx))
                        nPos += 1
                    Next
                Next

                nPos = 0
                For nSecIdx = 0 To 5
                    saTextLine = Split(tfp.ReadLine, ",", -1)
                    For nIdx = 1 To 64
                        mudtTplt(nPos).fDevThresh = CSng(saTextLine(nIdx))
                        nPos += 1
                    Next
                Next

                saTextLine = Split(tfp.ReadLine, ",", -1)
                nLen = CInt(saTextLine(1))

                '	ƒf[ƒ^•”
                '	‚·‚×‚Ä‚Ì’l‚ğŠÜ‚Ş‚Æ‚Í‚©‚¬‚Á‚Ä‚¿‚á‚Ñ‚Ì‚¾‚±‚Ì‚Íw‘è‚Å¤Ü‚È‚­‚Ü‚©‚¹‚Ä
                For nSecIdx = 0 To nLen - 1
                    ' The count line decides how many following lines are read, one sample each.
                    fSignal.Add(CSng(tfp.ReadLine))
                Next
                Threading.Thread.CurrentThread.CurrentCulture = oCulture
                '	[-7]”–ô¯»ÂĞß!! dˆ«±Ñ Ü¨Ü¤®ğU
            End Using

            ' The old array is pushed only after the whole file has been read, so a failed load
            ' adds nothing to the undo history.
            If (IsSignalValid) Then
                mstkPrevSignal.Push(mfSignal)
            End If
            ' A zero count clears the wave; the old samples can still be brought back with
            ' UndoSignal.
            If 0 < nLen Then
                mfSignal = fSignal.ToArray
            Else
                mfSignal = Nothing
            End If
            Call CalcSigma()
            Exit Sub
ErrHandler:
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
            MsgBox(Me.GetType.ToString & ".LoadWave[" & Err.Number & "]" & Err.Description, MsgBoxStyle.OkOnly, "Error")
        End Sub

        ''' <summary>
        ''' Writes the settings and samples to their own file in the format LoadWave reads,
        ''' replacing any file at strPath. Unlike WriteTo it leaves out the single NG and deviation
        ''' threshold lines and puts each sample on its own line.
        ''' </summary>
        Public Sub SaveWave(ByRef strPath As String)
            On Error GoTo ErrHandler

            Dim nIdx As Integer
            Dim sb As New System.Text.StringBuilder
            Dim nPos As Integer
            Dim nIdxItems As Integer
            ' Numbers go into the file with a period whatever the thread's culture, whose decimal
            ' comma would split a field.
            Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
            '	 “Ü‚È‚¢‚Æ‚«‚Ífƒpƒ‰ƒ[ƒ^‚ğŒ©‚ë€ĞL¯Ü
            Using sw As New System.IO.StreamWriter(strPath)
                sw.WriteLine("Name,{0}", mstrName)
                sw.WriteLine("Used,{0}", CInt(mbUsed))
                sw.WriteLine("Offset,{0}", mnOffset)
                sw.WriteLine("ApplyTo,{0}", CInt(menmApplyTo))
                sw.WriteLine("NGType,{0}", CInt(menmNGType))
                sw.WriteLine("ThreshType,{0}", CInt(menmThreshType))
                sw.WriteLine("Ope,{0}", CInt(menmOpe))
                sw.WriteLine("Intvl,{0}", mnInterval)
                sw.WriteLine("Rvs,{0}", CInt(mbRvsMatching))
                sw.WriteLine("IsltTh,{0}", mfStrkThresh)
                sw.WriteLine("SenType,{0}", CInt(menmSenType))

                nPos = 0
                For nIdx = 0 To 5
                    sb.Clear()
                    sb.Append(String.Format("Used{0},", nIdx))
                    For nIdxItems = 0 To 63
                        sb.Append(CInt(mudtTplt(nPos).bUsed))
                        sb.Append(",")
                        nPos += 1
                    Next
                    sb.Remove(sb.Length - 1, 1)
                    sw.WriteLine(sb.ToString)
                Next

                nPos = 0
                For nIdx = 0 To 5
                    sb.Clear()
                    sb.Append(String.Format("NGThresh{0},", nIdx))
                    For nIdxItems = 0 To 63
                        sb.Append(mudtTplt(nPos).fNGThresh)
                        sb.Append(",")
                        nPos += 1
                    Next
                    sb.Remove(sb.Length - 1, 1)
                    sw.WriteLine(sb.ToString)
                Next

                nPos = 0
                For nIdx = 0 To 5
                    sb.Clear()
                    sb.Append(String.Format("DevThresh{0},", nIdx))
                    For nIdxItems = 0 To 63
                        sb.Append(mudtTplt(nPos).fDevThresh)
                        sb.Append(",")
                        nPos += 1
                    Next
                    sb.Remove(sb.Length - 1, 1)
                    sw.WriteLine(sb.ToString)
                Next

                ' LoadWave reads exactly this many following lines as samples.
                If mfSignal IsNot Nothing Then
                    sw.WriteLine("SignalLen,{0}", mfSignal.Length)
                    For nIdx = 0 To UBound(mfSignal)
                        sw.WriteLine("{0}", mfSignal(nIdx))
                    Next
                Else
                    sw.WriteLine("SignalLen,{0}", 0)
                End If

                '	[-7]”–ô¯»ÂĞß!! dˆ«±Ñ Ü¨Ü¤®ğU

            End Using
            ' Restored here once the writer is closed, and in the handler when writing fails.
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
            Exit Sub
ErrHandler:
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
            MsgBox(Me.GetType.ToString & ".SaveWave[" & Err.Number & "]" & Err.Description, MsgBoxStyle.OkOnly, "Error")
        End Sub
        ''' <summary>
        ''' Turns the samples into an S-shaped step through clsSCurve.CalcCurve and returns its
        ''' result. The copy is pushed before the call, so an undo step is added even when CalcCurve
        ''' returns False and leaves the samples unchanged.
        ''' </summary>
        Public Function CalcSCurve(ByVal nIntvl As Integer, ByVal nSP As Integer) As Boolean
            On Error GoTo ErrHandler
            CalcSCurve = False

            If Not (IsSignalValid) Then
                Exit Function
            End If

            mstkPrevSignal.Push(mfSignal.Clone)

            ' CalcCurve edits the array it receives in place, so mfSignal itself changes and
            ' CalcSigma has to follow.
            CalcSCurve = clsSCurve.CalcCurve(mfSignal, nIntvl, nSP)
            CalcSigma()
            Exit Function
ErrHandler:
            MsgBox(Me.GetType.ToString & ".CalcSCurve[" & Err.Number & "]" & Err.Description, MsgBoxStyle.OkOnly, "Error")
        End Function
#End Region

    End Class

    ''' <summary>
    ''' S-shaped template wave: the samples become a half-cosine step from the first sample's
    ''' level to the last sample's level, nIntvl / nSP samples wide (rounded, at most the whole
    ''' signal) and centred on the signal; the samples before it keep the first level and those
    ''' after it the last. Returns False, with the samples unchanged, for fewer than 2 samples,
    ''' a pitch nSP below 1 or a width below 1 sample.
    ''' </summary>
    Private NotInheritable Class clsSCurve
        Public Shared Function CalcCurve(ByVal fSignal() As Single, ByVal nIntvl As Integer, ByVal nSP As Integer) As Boolean
            Dim nWidth As Integer
            Dim nStart As Integer
            Dim nIdx As Integer
            Dim fFirst As Single, fLast As Single

            CalcCurve = False
            If fSignal Is Nothing OrElse fSignal.Length < 2 OrElse nSP < 1 Then Exit Function
            ' Example: nIntvl 50 at pitch 10 gives a width of 5 samples; in 11 samples the step
            ' starts at (11 - 5) \ 2 = 3 and covers samples 3 to 7.
            nWidth = CInt(Math.Round(CSng(nIntvl) / CSng(nSP), MidpointRounding.AwayFromZero))
            If nWidth < 1 Then Exit Function
            If fSignal.Length < nWidth Then nWidth = fSignal.Length
            ' An odd spare sample goes after the step, so a width of 4 in 11 samples starts at 3
            ' and leaves 4 samples after it.
            nStart = (fSignal.Length - nWidth) \ 2

            ' Both end levels are taken before the loop, since the loop overwrites the samples
            ' they come from.
            fFirst = fSignal(0)
            fLast = fSignal(UBound(fSignal))
            For nIdx = 0 To UBound(fSignal)
                If nIdx < nStart Then
                    fSignal(nIdx) = fFirst
                ElseIf nStart + nWidth <= nIdx Then
                    fSignal(nIdx) = fLast
                Else
                    ' The half-turn is split into nWidth + 1 parts so the step stops short of both
                    ' levels. Example with width 5: the five samples lie 6.7%, 25%, 50%, 75% and
                    ' 93.3% of the way from the first level to the last.
                    fSignal(nIdx) = CSng(fFirst + (fLast - fFirst) * (1.0 - Math.Cos(Math.PI * (nIdx - nStart + 1) / (nWidth + 1))) / 2.0)
                End If
            Next
            CalcCurve = True
        End Function
    End Class

#Region "Members - Recipe.clsPtnMatching"

    ''' <summary>
    ''' Created in OnNew as a synchronized wrapper; AddTemplate keeps it in name order, while
    ''' ReadFrom and Clone append in stored order.
    ''' </summary>
    Private malTemplate As ArrayList '	clsTemplate List

    ''' <summary>
    ''' False-cancel settings, written and read as the single FalseCancel line; the defaults are
    ''' True, cDefInterval and 2.0.
    ''' </summary>
    Public Structure typFalseCancel
        Dim bElimSwelledTh As Boolean
        Dim fInterval As Single
        Dim fRateThresh As Single
    End Structure
    Private mudtCanFalse As typFalseCancel

#End Region

#Region "Properties - Recipe.clsPtnMatching"

    ''' <summary>
    ''' Returns the list itself, so callers that add to it directly bypass AddTemplate's name order
    ''' and duplicate check.
    ''' </summary>
    ReadOnly Property TemplateList() As ArrayList
        Get
            TemplateList = Me.malTemplate
        End Get
    End Property

    ''' <summary>
    ''' nIdx must be within the list; the item is cast back to clsTemplate.
    ''' </summary>
    Default ReadOnly Property Template(ByVal nIdx As Integer) As clsTemplate
        Get
            Template = CType(malTemplate.Item(nIdx), clsTemplate)
        End Get
    End Property

    ''' <summary>
    ''' Counts templates of the given sensor type whether or not they are used or have a signal.
    ''' </summary>
    ReadOnly Property NoOfTemplates(ByVal SenType As clsScan.enuSensorType) As Integer
        Get
            Dim nNoOfTemplates As Integer
            Dim Template As clsTemplate
            nNoOfTemplates = 0
            For Each Template In malTemplate
                With Template
                    If .SenType = SenType Then
                        nNoOfTemplates += 1
                    End If
                End With
            Next
            NoOfTemplates = nNoOfTemplates
        End Get
    End Property

    ''' <summary>
    ''' The flag is the first field of the FalseCancel line, written as -1 or 0 and read back as a
    ''' non-zero test; the interval and rate threshold below are the second and third fields.
    ''' </summary>
    Property ElimSwelledTh() As Boolean
        Get
            ElimSwelledTh = mudtCanFalse.bElimSwelledTh
        End Get
        Set(ByVal value As Boolean)
            mudtCanFalse.bElimSwelledTh = value
        End Set
    End Property

    Property MagOfLineInterval() As Single
        Get
            MagOfLineInterval = mudtCanFalse.fInterval
        End Get
        Set(ByVal value As Single)
            mudtCanFalse.fInterval = value
        End Set
    End Property

    Property RateThresh() As Single
        Get
            RateThresh = mudtCanFalse.fRateThresh
        End Get
        Set(ByVal value As Single)
            mudtCanFalse.fRateThresh = value
        End Set
    End Property
#End Region

#Region "Methods - Recipe.clsPtnMatching"

    ''' <summary>
    ''' Returns the first template whose name equals strName, or Nothing when none does; the list is
    ''' scanned in order rather than searched by name order.
    ''' </summary>
    Public Function GetTemplateByName(ByRef strName As String) As clsTemplate
        On Error GoTo ErrHandler
        Dim objTmplt As clsTemplate

        GetTemplateByName = Nothing

        For Each objTmplt In malTemplate
            If objTmplt.Name = strName Then
                GetTemplateByName = objTmplt
                Exit Function
            End If
        Next
        Exit Function
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".GetTemplateByName[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Inserts the template at its place in name order and returns True; when a template of that
    ''' name is already listed nothing is added and False is returned. The binary search finds the
    ''' right place only while the list stays sorted by name.
    ''' </summary>
    Public Function AddTemplate(ByRef objTpl As clsTemplate) As Boolean
        On Error GoTo ErrHandler

        Dim nIdx As Integer
        AddTemplate = False
        nIdx = malTemplate.BinarySearch(objTpl)
        If nIdx < 0 Then
            ' A negative BinarySearch result is the bitwise complement of the insertion point.
            ' Example: with names A and C, adding B yields -2, and Not -2 is 1, between them.
            malTemplate.Insert(Not nIdx, objTpl)

            Return True
        End If
        Exit Function
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".AddTemplate[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' True when some used template of the sensor type has a signal and an Operation of AndOpe or
    ''' AndOrOpe; OrThenAndOpe and AndThenOrOpe are not counted. The loop stops at the first hit.
    ''' </summary>
    Public Function AndOpeExist(ByVal enmSenType As clsScan.enuSensorType) As Boolean
        On Error GoTo ErrHandler
        Dim Template As clsTemplate

        AndOpeExist = False
        For Each Template In malTemplate
            With Template
                If .SenType = enmSenType AndAlso .Used Then
                    If .Operation = enuOpe.AndOpe OrElse _
                        .Operation = enuOpe.AndOrOpe Then
                        If .IsSignalValid Then
                            AndOpeExist = True
                        End If
                    End If
                End If
            End With
            If AndOpeExist = True Then
                Exit Function
            End If
        Next
        Exit Function
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".AndOpeExist[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Same test with XorOpe as the only operation counted.
    ''' </summary>
    Public Function XorOpeExist(ByVal enmSenType As clsScan.enuSensorType) As Boolean
        On Error GoTo ErrHandler
        Dim Template As clsTemplate

        XorOpeExist = False
        For Each Template In malTemplate
            With Template
                If .SenType = enmSenType AndAlso _
                    .Used AndAlso _
                    .Operation = enuOpe.XorOpe Then
                    If .IsSignalValid Then
                        XorOpeExist = True
                    End If
                End If
            End With
            If XorOpeExist = True Then
                Exit Function
            End If
        Next
        Exit Function
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".XorOpeExist[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Same test for OrOpe or AndOrOpe, so an AndOrOpe template counts for both this and
    ''' AndOpeExist.
    ''' </summary>
    Public Function OrOpeExist(ByVal enmSenType As clsScan.enuSensorType) As Boolean
        On Error GoTo ErrHandler
        Dim Template As clsTemplate

        OrOpeExist = False
        For Each Template In malTemplate
            With Template
                If .SenType = enmSenType AndAlso .Used Then
                    If .Operation = enuOpe.OrOpe OrElse _
                        .Operation = enuOpe.AndOrOpe Then
                        If .IsSignalValid Then
                            OrOpeExist = True
                        End If
                    End If
                End If
            End With
            If OrOpeExist = True Then
                Exit Function
            End If
        Next
        Exit Function
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OrOpeExist[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' The base constructor runs first; OnNew then creates the template list that the other members
    ''' need.
    ''' </summary>
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    Protected Overrides Sub OnNew()
        On Error GoTo ErrHandler
        malTemplate = New ArrayList
        ' The wrapper locks around each single list call; Clone wraps its new list the same way.
        malTemplate = ArrayList.Synchronized(malTemplate)
        mudtCanFalse.bElimSwelledTh = True
        mudtCanFalse.fInterval = cDefInterval
        mudtCanFalse.fRateThresh = 2.0F
        Exit Sub
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    '   ‰Šú‰»ŠÖ” 
    Private Sub Clear()
        ' Empties the list and restores the false-cancel defaults also set in OnNew, without
        ' touching the base recipe.
        Call ClearTmplt()
        mudtCanFalse.bElimSwelledTh = True
        mudtCanFalse.fInterval = cDefInterval
        mudtCanFalse.fRateThresh = 2.0F
    End Sub

    '	templateƒŠƒXƒgƒNƒŠƒA
    Public Sub ClearTmplt()
        On Error GoTo ErrHandler
        malTemplate.Clear()
        Exit Sub
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ClearTmplt[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    '   ’zŠử‰»
    Public Overrides Sub MakeNewRecipe( _
        ByRef strWorkName As String, _
        ByVal nCells As Short, _
        ByVal nRows As Short, _
        ByVal nSensors As Short, _
        ByVal nLines As Integer, _
        ByVal nCrossLines As Integer, _
        ByVal dPitch As Double, _
        ByVal dCrossPitch As Double)

        On Error GoTo ErrHandler

        ' Templates and false-cancel settings are reset before the base recipe builds its new
        ' data.
        Call Clear()
        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        Exit Sub
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    '   “Ç¯İ”ò‰»
    Friend Overrides Function ReadFrom( _
            ByRef tfp As System.IO.StringReader, _
            ByVal nVersion As Integer) As Boolean

        On Error GoTo ErrHandler
        Dim nTPCnt As Integer
        Dim nIdx As Integer

        ' The base part is read first from the same reader; its result stands unless a template
        ' block fails.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        ' Existing templates are removed before loading, so a read replaces the list rather than
        ' adding to it.
        Call Clear()

        '	1009‚Å’Ç‰ÁE‘S–Ú“®
        If 1009 <= nVersion Then

            '   ƒ^ƒOƒeƒLƒXƒg‚Ì“Ç‚İ‚İ
            tfp.ReadLine()
            Dim sa() As String = Split(tfp.ReadLine(), ",")
            ' The line after the section header gives the template count; the header itself is
            ' read and discarded unchecked.
            nTPCnt = CInt(sa(1))
            For nIdx = 0 To nTPCnt - 1
                ' Each template reads its own block from the same reader, so the count must
                ' match the number of blocks that follow. One that cannot be read is left out and
                ' fails the read.
                Dim objTmplt As clsTemplate = clsTemplate.ReadFrom(tfp, nVersion)
                If objTmplt Is Nothing Then ReadFrom = False Else malTemplate.Add(objTmplt)
            Next

            ' Files from before 1012 have no FalseCancel line and keep the defaults; fields 1 to 3
            ' hold the flag, interval and rate threshold.
            If 1012 <= nVersion Then
                sa = Split(tfp.ReadLine, ",", -1)
                mudtCanFalse.bElimSwelledTh = (CInt(sa(1)) <> 0)
                mudtCanFalse.fInterval = CSng(sa(2))
                mudtCanFalse.fRateThresh = CSng(sa(3))
            End If

        End If
        Exit Function
ErrHandler:
        ReadFrom = False
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Writes the base recipe, the section header, the count, each template block in list order and
    ''' the FalseCancel line, in the order ReadFrom reads them. A template that fails makes the
    ''' result False, but the remaining blocks are still written.
    ''' </summary>
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrHandler

        Dim nIdx As Integer

        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=PtnMatching=")
        sw.WriteLine("NoOfTemplates,{0}", malTemplate.Count)
        For nIdx = 0 To malTemplate.Count - 1
            If Not CType(malTemplate(nIdx), clsTemplate).WriteTo(sw) Then WriteTo = False
        Next
        sw.WriteLine("FalseCancel,{0},{1},{2}", CInt(mudtCanFalse.bElimSwelledTh), mudtCanFalse.fInterval, mudtCanFalse.fRateThresh)
        Exit Function
ErrHandler:
        WriteTo = False
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>
    ''' Base cleanup runs first, then the templates are dropped and the false-cancel settings reset.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        MyBase.OnDispose()
        Clear()
    End Sub

    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    '   ƒƒ“ƒo‚ÌƒVƒƒƒ[ƒNƒ[ƒƒRƒs[‚ÆƒEƒIƒbƒ`
    Function Clone() As clsPtnMatching
        Dim objClone As clsPtnMatching
        Dim objTmplt As clsTemplate

        ' MemberwiseClone copies the false-cancel structure by value, but the list reference stays
        ' shared until it is replaced below.
        objClone = CType(MemberwiseClone(), clsPtnMatching)

        With objClone
            ' The cloned list is emptied and refilled with template clones, so the copy shares no
            ' template, signal or channel array with the original, and the templates keep their
            ' order.
            .malTemplate = CType(malTemplate.Clone, ArrayList)
            .malTemplate = ArrayList.Synchronized(.malTemplate)
            .malTemplate.Clear()
            For Each objTmplt In malTemplate
                .malTemplate.Add(objTmplt.Clone)
            Next
        End With

        Return objClone

    End Function

#End Region

End Class
