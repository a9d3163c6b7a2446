Option Strict On
Option Explicit On
Imports System.Text
Imports Foundation

Partial Public Class clsAdjstLineLoc
    Inherits clsRecipeBase
    Implements ICloneable

#Region "構造体"
    ''' <summary>
    ''' One channel's correction setup; the array of these holds one entry per AD channel.
    ''' </summary>
    Private Structure typDB
        Dim enmCompenWay As enuCompenWay    '補正方法
        Dim nEvalPercent As Integer         '判定信頼度
    End Structure
#End Region
#Region "列挙定数"
    ''' <summary>
    ''' Stored and written as its numeric value, so files hold 0, 1 or 2 per channel.
    ''' </summary>
    Public Enum enuCompenWay As Short
        NonUse = 0S                         '使用せず
        Compen_Single = 1S                  '非補間
        Compen_Multiple = 2S                '補間
    End Enum
#End Region

#Region "変数"
    Private Const cDfltEvalPer As Integer = 100     '判定信頼度の初期値
    Private Const cnCrrLimit As Integer = 0         '補正リミットの初期値
    ''' <summary>
    ''' Sized in the constructor to Environment.clsEnvVars.cnADChsMax entries; ReadFrom and WriteTo
    ''' address entries 0 to 383 only.
    ''' </summary>
    Private mudtDB() As typDB                       'ADCh毎の設定(384)
    Private mbCrrUse As Boolean                     '補正使用
    Private mnCrrLimit As Integer                   '補正リミット
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' Indexed by AD channel and the class's default member, so obj(ch) reads or sets that channel;
    ''' ch outside 0 to UBound(mudtDB) raises an index error.
    ''' </summary>
    Default Public Property CompenWay(ByVal nADCh As Integer) As enuCompenWay
        Get
            CompenWay = enuCompenWay.NonUse
            ' While mbValid is False the getter returns the default (NonUse) and the setter
            ' ignores the value without setting mbModified.
            If mbValid = False Then Exit Property
            CompenWay = mudtDB(nADCh).enmCompenWay
        End Get
        Set(ByVal Value As enuCompenWay)
            If mbValid = False Then Exit Property
            mudtDB(nADCh).enmCompenWay = Value
            mbModified = True
        End Set
    End Property
    Public Property EvalPercent(ByVal nADCh As Integer) As Integer
        Get
            ' An invalid recipe reports 100 for every channel.
            EvalPercent = cDfltEvalPer
            If mbValid = False Then Exit Property
            EvalPercent = mudtDB(nADCh).nEvalPercent
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property
            mudtDB(nADCh).nEvalPercent = Value
            mbModified = True
        End Set
    End Property
    Public Property CrrUse() As Boolean
        Get
            CrrUse = False
            If mbValid = False Then Exit Property
            CrrUse = mbCrrUse
        End Get
        Set(ByVal Value As Boolean)
            If mbValid = False Then Exit Property
            mbCrrUse = Value
            mbModified = True
        End Set
    End Property
    Public Property CrrLimit() As Integer
        Get
            CrrLimit = cnCrrLimit
            If mbValid = False Then Exit Property
            CrrLimit = mnCrrLimit
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property
            mnCrrLimit = Value
            mbModified = True
        End Set
    End Property
#End Region

#Region "メソッド"
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' The array must exist before OnNew, because OnNew walks it with UBound to reset each
        ' channel.
        ReDim mudtDB(Environment.clsEnvVars.cnADChsMax - 1)
        OnNew()
    End Sub
    Protected Overrides Sub OnNew()
        On Error GoTo ErrHandler
        Dim b As Integer

        ' Resets every channel to NonUse with the default evaluation percent, and turns correction
        ' off with the default limit.
        For b = 0 To UBound(mudtDB)
            With mudtDB(b)
                .enmCompenWay = enuCompenWay.NonUse
                .nEvalPercent = cDfltEvalPer
            End With
        Next b
        mbCrrUse = False
        mnCrrLimit = cnCrrLimit

        Exit Sub
ErrHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    ''' <summary>
    ''' Reads the section that WriteTo writes, for every nVersion: a header line, six CompenWay
    ''' rows, six EvalPer rows, then the Use/Limit line.
    ''' </summary>
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrHandler
        Dim b As Integer
        Dim i As Integer
        Dim a As Integer
        Dim strBuffs() As String

        ' Parsing continues even if the base read returned False, and that False stays the result.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        'ラインメモリメモ
        tfp.ReadLine()
        i = 0
        For b = 0 To 5
            strBuffs = Split(tfp.ReadLine, ",")
            For a = 0 To 63
                ' Index a+1 skips the row label at position 0; channel i is row b times 64 plus a,
                ' so row 2, value 5 fills channel 133.
                mudtDB(i).enmCompenWay = CType(CShort(strBuffs(a + 1)), enuCompenWay)
                i += 1
            Next a
        Next b

        ' i restarts at 0 because the EvalPer rows cover the same 384 channels in the same order.
        i = 0
        For b = 0 To 5
            strBuffs = Split(tfp.ReadLine, ",")
            For a = 0 To 63
                mudtDB(i).nEvalPercent = CInt(strBuffs(a + 1))
                i += 1
            Next a
        Next b

        strBuffs = Split(tfp.ReadLine, ",")
        ' The Use field is written as -1 or 0, which CBool turns into True or False; Limit sits at
        ' index 3 after its label at index 2.
        mbCrrUse = CBool(strBuffs(1))
        mnCrrLimit = CInt(strBuffs(3))

        Exit Function
ErrHandler:
        ' A short row or non-numeric value ends the read here; channels filled before the error
        ' keep their new values.
        ReadFrom = False
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrHandler
        Dim b As Integer
        Dim i As Integer
        Dim a As Integer
        Dim sb As New StringBuilder

        ' The section is written even when the base part returned False; the result then stays
        ' False.
        WriteTo = MyBase.WriteTo(sw)

        'ラインメモリメモ
        sw.WriteLine("=AdjustLineLoc=")
        i = 0
        ' Six rows of 64 values each, so mudtDB must hold at least 384 channels; i runs 0 to 383
        ' across all rows.
        For b = 0 To 5
            sb.Clear()
            ' The label CompenWay0 to CompenWay5 occupies field 0, which ReadFrom skips by reading
            ' from a+1.
            sb.Append(String.Format("CompenWay{0},", b))
            For a = 0 To 63
                ' Written as its numeric value, so a row 0 with every channel NonUse reads
                ' CompenWay0 followed by 64 zeros.
                sb.Append(CInt(mudtDB(i).enmCompenWay))
                sb.Append(",")
                i += 1
            Next a
            ' Drops the trailing comma after the 64th value.
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next b

        ' Same layout as the CompenWay rows; with defaults each value is 100.
        i = 0
        For b = 0 To 5
            sb.Clear()
            sb.Append(String.Format("EvalPer{0},", b))
            For a = 0 To 63
                sb.Append(mudtDB(i).nEvalPercent)
                sb.Append(",")
                i += 1
            Next a
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next b

        sb.Clear()
        ' CInt(True) is -1 in VB, so an enabled correction is written as "Use,-1,...".
        sb.Append(String.Format("Use,{0},Limit,{1}", CInt(mbCrrUse), mnCrrLimit))
        sw.WriteLine(sb.ToString)

        Exit Function
ErrHandler:
        WriteTo = False
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
    ''' <summary>
    ''' Routes the interface call to the typed Clone.
    ''' </summary>
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function
    Public Function Clone() As clsAdjstLineLoc
        Dim cln As clsAdjstLineLoc
        ' The scalar fields mbCrrUse and mnCrrLimit are copied by MemberwiseClone itself.
        cln = DirectCast(Me.MemberwiseClone, clsAdjstLineLoc)
        'Array
        cln.mudtDB = DirectCast(Me.mudtDB.Clone, typDB())
        Return cln

    End Function
#End Region

End Class
