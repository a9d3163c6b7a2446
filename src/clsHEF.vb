' Keeps per-channel enable flags and amplitudes for a recipe section and builds normalized
' Gaussian kernels on demand. There are two independent kernel caches, each paired with an entry
' of mudtParam that records the span, pitch and coefficient it was built from. CalcGaussian
' rebuilds a cache only when the requested parameters differ, and callers always receive a copy.
' ReadFrom and WriteTo extend the base class's stream, after the base section, with six Used lines
' and then six Amp lines of 64 values each.
Imports Foundation.clsUtility

<Serializable> _
Public Class clsHEF
    Inherits clsRecipeBase
    Implements ICloneable

    'Gaussian計算キャッシュ
    Friend Structure typParam
        Dim fDfrncSpan As Single
        Dim nSP As Integer
        Dim fLenCoef As Single
    End Structure
    ''' <summary>
    ''' Entry 0 records the parameters behind mdGaussian and entry 1 those behind mdGaussianS. The
    ''' arrays stay Nothing until first requested, which forces the first build.
    ''' </summary>
    Private mudtParam() As typParam = { _
                                        New typParam(), New typParam() _
                                      }
    Private mdGaussian As Double()
    Private mdGaussianS As Double()

    'ADCｈ毎の状態
    Private Structure typHEF
        Dim bUsed As Boolean
        Dim fAmp As Single
    End Structure
    ''' <summary>
    ''' The array is sized in New from cnADChsMax. ReadFrom and WriteTo index entries 0 to 383, so
    ''' it must hold at least 384 entries.
    ''' </summary>
    Private mudtHEF() As typHEF

    ''' <summary>
    ''' As the default property, obj(n) reads or sets the flag for index n. An out-of-range n raises
    ''' IndexOutOfRangeException, and while the object is invalid the getter returns False.
    ''' </summary>
    Default Public Property Used(ByVal nADCh As Integer) As Boolean
        Get
            Dim bData As Boolean = False
            If mbValid = False Then Exit Property
            bData = mudtHEF(nADCh).bUsed
            Return bData
        End Get
        Set(ByVal value As Boolean)
            If mbValid = False Then Exit Property
            mudtHEF(nADCh).bUsed = value
            mbModified = True
        End Set
    End Property
    Public Property Amp(ByVal nADCh As Integer) As Single
        Get
            ' 2 is the same default that Clear assigns.
            Dim fData As Single = 2
            If mbValid = False Then Return fData
            fData = mudtHEF(nADCh).fAmp
            Return fData
        End Get
        Set(ByVal value As Single)
            If mbValid = False Then Exit Property
            mudtHEF(nADCh).fAmp = value
            mbModified = True
        End Set
    End Property
    Public ReadOnly Property Gaussian(ByVal fDfrncSpan As Single, _
                                      ByVal nSP As Integer, _
                                      ByVal fCoef As Single) As Double()
        Get
            With mudtParam(0)
                ' A cache hit needs an existing kernel and all three parameters exactly equal to
                ' those last used. The Single values are compared exactly, so any difference
                ' causes a rebuild.
                If mdGaussian IsNot Nothing Then
                    If fDfrncSpan = .fDfrncSpan Then
                        If nSP = .nSP Then
                            If fCoef = .fLenCoef Then
                                GoTo skip
                            End If
                        End If
                    End If
                End If

                ' CalcGaussian replaces mdGaussian with a new array through ByRef, and the
                ' parameters are then recorded for the next comparison.
                CalcGaussian(mdGaussian, fDfrncSpan, nSP, fCoef)
                .fDfrncSpan = fDfrncSpan
                .nSP = nSP
                .fLenCoef = fCoef
            End With
skip:

            Dim dData() As Double
            ' A copy is returned so callers cannot alter the cached kernel.
            dData = CType(mdGaussian.Clone, Double())
            Return dData
        End Get
    End Property
    Public ReadOnly Property GaussianS(ByVal fDfrncSpan As Single, _
                                       ByVal nSP As Integer, _
                                       ByVal fCoef As Single) As Double()
        Get
            ' This is the same cache logic as Gaussian, kept separately so that two kernels with
            ' different parameters can be held at once.
            With mudtParam(1)
                If mdGaussianS IsNot Nothing Then
                    If fDfrncSpan = .fDfrncSpan Then
                        If nSP = .nSP Then
                            If fCoef = .fLenCoef Then
                                GoTo skip
                            End If
                        End If
                    End If
                End If

                CalcGaussian(mdGaussianS, fDfrncSpan, nSP, fCoef)
                .fDfrncSpan = fDfrncSpan
                .nSP = nSP
                .fLenCoef = fCoef
            End With
skip:

            Dim dData() As Double
            dData = CType(mdGaussianS.Clone, Double())
            Return dData
        End Get
    End Property

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' The array is sized before OnNew because Clear walks every entry.
        ReDim mudtHEF(Environment.clsEnvVars.cnADChsMax - 1)
        OnNew()
    End Sub

    Protected Overrides Sub OnNew()
        On Error GoTo HandleErr
        ' Clear is also called by MakeNewRecipe and by ReadFrom for old versions, so all three
        ' paths give the same defaults.
        Clear()
        Exit Sub

HandleErr:
        Const csFUNC_NAME As String = ".OnNew"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Private Sub Clear()
        Dim ch As Integer

        For ch = 0 To UBound(mudtHEF)
            With mudtHEF(ch)
                .bUsed = False
                .fAmp = 2        '必要な初期値は個別に設定
            End With
        Next ch
    End Sub

    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, _
                                       ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo HandleErr

        Clear()

        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, _
                             nLines, nCrossLines, dPitch, dCrossPitch)

        Exit Sub

HandleErr:
        Const csFUNC_NAME As String = ".MakeNewRecipe"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Sub


    '保存
    Friend Overrides Function ReadFrom(ByRef tfp As IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo HandleErr
        Dim nADCh, nSensor, ch As Integer
        Dim sLines As String()

        Dim bRet As Boolean

        bRet = MyBase.ReadFrom(tfp, nVersion)

        ' Streams before version 1022 hold no HEF section, so the values are reset to defaults
        ' instead of read.
        If 1022 <= nVersion Then
            '見出し↓
            tfp.ReadLine()
            'Used、Amp を個別に読む
            nSensor = 0

            For nADCh = 0 To 5
                sLines = Split(tfp.ReadLine, ",")
                For ch = 0 To 63
                    mudtHEF(nSensor).bUsed = CBool(sLines(ch + 1))
                    nSensor = nSensor + 1
                Next ch
            Next nADCh

            ' The Amp lines follow all the Used lines in the same layout. A short line or a bad
            ' number jumps to HandleErr, and the entries already read keep their new values.
            nSensor = 0
            For nADCh = 0 To 5
                sLines = Split(tfp.ReadLine, ",")
                For ch = 0 To 63
                    mudtHEF(nSensor).fAmp = CSng(sLines(ch + 1))
                    nSensor = nSensor + 1
                Next ch
            Next nADCh
        Else
            Clear()
        End If
        Return bRet

HandleErr:
        ReadFrom = False
        Const csFUNC_NAME As String = ".ReadFrom"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo HandleErr
        Dim ch, nADCh, nSensor As Integer
        Dim sb As New Text.StringBuilder()
        Dim bRet As Boolean

        bRet = MyBase.WriteTo(sw)


        sw.WriteLine("=HEF=")
        'Used、Amp を個別に書く

        nSensor = 0
        For nADCh = 0 To 5
            sb.Clear()
            sb.Append(String.Format("Used{0},", nADCh))
            For ch = 0 To 63
                ' CInt writes True as -1, which CBool in ReadFrom reads back as True.
                sb.Append(CInt(mudtHEF(nSensor).bUsed))
                sb.Append(",")
                nSensor = nSensor + 1
            Next
            ' This drops the comma left after the 64th value.
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next nADCh

        nSensor = 0
        For nADCh = 0 To 5
            sb.Clear()
            sb.Append(String.Format("Amp{0},", nADCh))
            For ch = 0 To 63
                sb.Append(mudtHEF(nSensor).fAmp)
                sb.Append(",")
                nSensor = nSensor + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next nADCh

        Return bRet

HandleErr:
        WriteTo = False
        Const csFUNC_NAME As String = ".WriteTo"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    'Gaussianカーネル計算
    Public Shared Sub CalcGaussian(ByRef dGaussian() As Double, ByVal fDfrncSpan As Single, _
                                   ByVal nSP As Integer, ByVal fCoef As Single)
        Dim nHalf As Integer
        Dim dStep As Double
        Dim i As Integer
        Dim dx As Double
        Dim dA As Double
        Dim dWork As Double

        ' The kernel width in samples is span / pitch × coef, rounded half away from zero. An nSP
        ' of 0 makes the quotient infinite or NaN, and CInt then raises OverflowException, which
        ' leaves this method since it has no handler.
        nHalf = CInt(Math.Round(CDbl(fDfrncSpan) / nSP * fCoef, MidpointRounding.AwayFromZero))


        ' The width is forced to at least 3 and to odd, then halved: a width of 10 becomes 11 and
        ' gives nHalf 5, and any width under 3 gives nHalf 1.
        If nHalf < 3 Then nHalf = 3
        If nHalf Mod 2 = 0 Then nHalf = nHalf + 1
        nHalf = nHalf \ 2
        ' The half-width always covers 3 standard deviations, so with nHalf 5 the step is 0.6 and
        ' the samples lie at -3, -2.4, and so on up to 3.
        dStep = 3.0 / nHalf
        ' The array has 2 × nHalf + 1 elements, with the centre at index nHalf.
        ReDim dGaussian(nHalf * 2)
        ' Each weight is the standard normal density times the step, approximating its area. With
        ' nHalf 5 the eleven weights add up to about 1, while nHalf 1 gives three coarse weights
        ' summing to about 1.22.
        dA = 1.0 / Math.Sqrt(2.0 * Math.PI) * dStep
        For i = -nHalf To nHalf
            dx = dStep * i
            dWork = Math.Exp(-dx * dx / 2.0) * dA
            dGaussian(i + nHalf) = dWork
        Next i
    End Sub

    'コピー
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public Shadows Function Clone() As clsHEF
        ' MemberwiseClone leaves both objects sharing the kernel arrays. That is harmless because
        ' CalcGaussian assigns a new array rather than writing into the old one, and callers only
        ' ever receive copies.
        Dim obj As clsHEF = CType(Me.MemberwiseClone, clsHEF)
        ' The channel array is copied so that editing the clone's settings leaves the source
        ' unchanged, and the kernel parameters so that the clone's Gaussian leaves the source's
        ' cache valid.
        obj.mudtHEF = CType(Me.mudtHEF.Clone, typHEF())
        obj.mudtParam = CType(Me.mudtParam.Clone, typParam())
        Return obj
    End Function
End Class
