' Keeps three display voltage ranges for the user interface: input, standard and pattern. Each is
' a two-element integer array with the lower bound at index 0 and the upper bound at index 1.
' OnNew allocates the arrays through typUI.Initialize and fills them with the shared defaults -110
' and 1600. ReadFrom then overwrites elements of those existing arrays, so it depends on the
' constructor having allocated them. WriteTo and ReadFrom exchange one header line and one
' six-field line in a fixed order: input, then standard, then pattern, with the lower bound before
' the upper.
Imports Foundation.clsUtility

<Serializable()> _
Public Class clsUserIF
    Inherits Recipe.clsRecipeBase
    Implements ICloneable

#Region "Constants & Enumerations & Structures"
    ''' <summary>
    ''' Arrays inside a structure are references, which is why Clone has to copy each of them
    ''' separately.
    ''' </summary>
    Private Structure typUI
        ''' <summary>n番目 Input定電圧[V]</summary>
        Friend nInputVltRange() As Integer
        ''' <summary>n番目 標準電圧範囲</summary>
        Friend nSTDVltRange() As Integer
        ''' <summary>n番目 不良波形電圧</summary>
        Friend nPatternVltRange() As Integer

        ''' <summary>
        ''' ReDim with an upper bound of 1 gives two elements, so the properties accept only the
        ''' indexes 0 and 1.
        ''' </summary>
        Friend Sub Initialize()
            ReDim Me.nInputVltRange(1)
            Me.nInputVltRange(0) = cBelow
            Me.nInputVltRange(1) = cAbove
            ReDim Me.nSTDVltRange(1)
            Me.nSTDVltRange(0) = cBelow
            Me.nSTDVltRange(1) = cAbove
            ReDim Me.nPatternVltRange(1)
            Me.nPatternVltRange(0) = cBelow
            Me.nPatternVltRange(1) = cAbove
        End Sub
    End Structure

    ''' <summary>
    ''' Shared by all instances. Initialize copies these values into each array, so later edits to
    ''' an instance's arrays leave the defaults unchanged.
    ''' </summary>
    Private Shared cBelow As Integer = -110 '（≒マイナス１Ｖ）
    Private Shared cAbove As Integer = 1600 '（＝ワースト２で１．５Ｖ出す）Pattern表示用Range既定値
#End Region

#Region "Variables"
    Private mudtUI As typUI
#End Region

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

#Region "Properties [Get & Set]"
    ''' <summary>Input定電圧[V]</summary>
    Default Public Property InputVltRange(ByVal nIdx As Integer) As Integer
        Get
            ' The stored element is assigned before the validity check, so the getter returns it
            ' whether or not mbValid holds. Indexes other than 0 and 1 raise an error.
            InputVltRange = mudtUI.nInputVltRange(nIdx)

            If Not (mbValid) Then Exit Property

            Return mudtUI.nInputVltRange(nIdx)
        End Get
        Set(ByVal Value As Integer)

            ' The setter changes nothing while the data is invalid.
            If Not (mbValid) Then Exit Property

            mudtUI.nInputVltRange(nIdx) = Value
            mbModified = True

        End Set
    End Property

    ''' <summary>標準電圧範囲[V](非表示)</summary>
    Public Property STDVltRange(ByVal nIdx As Integer) As Integer
        Get
            ' As in InputVltRange, the stored element is returned even when the data is invalid.
            STDVltRange = mudtUI.nSTDVltRange(nIdx)

            If Not (mbValid) Then Exit Property

            Return mudtUI.nSTDVltRange(nIdx)
        End Get
        Set(ByVal Value As Integer)

            If Not (mbValid) Then Exit Property

            mudtUI.nSTDVltRange(nIdx) = Value
            mbModified = True

        End Set
    End Property

    ''' <summary>Pattern波形電圧[V]</summary>
    Public Property PatternVltRange(ByVal nIdx As Integer) As Integer
        Get
            PatternVltRange = mudtUI.nPatternVltRange(nIdx)

            If Not (mbValid) Then Exit Property

            Return mudtUI.nPatternVltRange(nIdx)
        End Get
        Set(ByVal Value As Integer)

            If Not (mbValid) Then Exit Property

            mudtUI.nPatternVltRange(nIdx) = Value
            mbModified = True

        End Set
    End Property
#End Region

#Region "Event & Delegate [Function & Method]"
    Protected Overrides Sub OnNew()

        On Error GoTo Catch_

        ' Must run before ReadFrom or any property use, because the arrays are Nothing until
        ' Initialize runs.
        Call Me.mudtUI.Initialize()

        Exit Sub

Catch_:
        MyMsgBox(LogPathAtNew, _
                 Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, _
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>レシピファイルの読み込み(本メソッドだけ生成時 or 編集中レシピの読込で使われる）</summary>
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean 'Override

        On Error GoTo Catch_

        Dim words() As String

        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        tfp.ReadLine() '=UserInterface=

        ' <<Abstract >>
        ' N行
        ' N+1行:Input定電圧下限[V],Input定電圧上限[V],標準電圧範囲下限[V],標準電圧範囲上限[V],Pattern波形電圧下限[V],Pattern波形電圧上限[V]
        words = Split(tfp.ReadLine, ",")
        ' This line has no label column, so fields 0 to 5 map directly. Example: the default line
        ' -110,1600,-110,1600,-110,1600 restores the values set by Initialize. A line with fewer
        ' than six fields raises an error, and the fields read before it stay stored.
        mudtUI.nInputVltRange(0) = CInt(words(0))
        mudtUI.nInputVltRange(1) = CInt(words(1))
        mudtUI.nSTDVltRange(0) = CInt(words(2))
        mudtUI.nSTDVltRange(1) = CInt(words(3))
        mudtUI.nPatternVltRange(0) = CInt(words(4))
        mudtUI.nPatternVltRange(1) = CInt(words(5))

        Exit Function

Catch_:
        ReadFrom = False
        MyMsgBox(LogPathAtNew, _
                 Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, _
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ''' <summary>レシピファイルの書き込み</summary>
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean 'Override

        On Error GoTo Catch_

        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=UserInterface=")

        '<<Abstract >>
        'N行
        'N+1行:Input定電圧下限[V],Input定電圧上限[V],標準電圧範囲下限[V],標準電圧範囲上限[V],Pattern波形電圧下限[V],Pattern波形電圧上限[V]
        sw.WriteLine("{0},{1},{2},{3},{4},{5}", _
            mudtUI.nInputVltRange(0), _
            mudtUI.nInputVltRange(1), _
            mudtUI.nSTDVltRange(0), _
            mudtUI.nSTDVltRange(1), _
            mudtUI.nPatternVltRange(0), _
            mudtUI.nPatternVltRange(1))

        Exit Function

Catch_:
        WriteTo = False
        MyMsgBox(LogPathAtNew, _
                 Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, _
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
#End Region

#Region "clone"

#Region "ICloneable メンバ"
    ''' <summary>自身の内容をコピーして新しく生成されたインスタンスを返す</summary>
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function
#End Region

#Region "自身の内容をコピーして新しく生成されたインスタンスを返す"
    ''' <summary>自身の内容をコピーして新しく生成されたインスタンスを返す</summary>
    Public Shadows Function Clone() As clsUserIF
        Dim UserIFInfo As clsUserIF

        '値渡し用新インスタンス生成
        UserIFInfo = CType(Me.MemberwiseClone, clsUserIF)

        ' Without these copies the clone and the original would share the range arrays, and
        ' editing either one would change the other.
        With UserIFInfo

            'データ配列(可変長[=動的配列])を値渡し
            .mudtUI.nInputVltRange = CType(Me.mudtUI.nInputVltRange.Clone, Integer())
            .mudtUI.nPatternVltRange = CType(Me.mudtUI.nPatternVltRange.Clone, Integer())
            .mudtUI.nSTDVltRange = CType(Me.mudtUI.nSTDVltRange.Clone, Integer())

        End With

        Return UserIFInfo
    End Function
#End Region

#End Region

End Class
