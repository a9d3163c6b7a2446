' Holds a recipe section with an on/off flag and two integer settings: a width threshold in ns and
' a voltage level in mV, each defaulting to 100. OnNew sets the defaults at construction. The
' properties read and change the values only while the base mbValid flag holds, and each write
' marks the recipe modified. WriteTo appends a header line and one comma-separated line after the
' base data, and ReadFrom must consume the same two lines in the same order after its own base
' read.
Imports Foundation.clsUtility

Public Class clsSpikeFalseRmv
    Inherits Recipe.clsRecipeBase
    Implements ICloneable

#Region "Constants & Enumerations & Structures"
    Private Const cnWidthTh As Integer = 100        'Spike抜けTh[ns] 既定値
    Private Const cnWidthLevel As Integer = 100     'Spike抜けTh電圧レベル[mV] 既定値
#End Region

#Region "Variables"
    Private mbUsed As Boolean
    Private mnWidthTh As Integer        'Spike抜けTh[ns]
    Private mnWidthLevel As Integer     'Spike抜けTh電圧レベル[mV]
#End Region

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

#Region "Properties [Get & Set]"
    ''' <summary>使用・非使用区分</summary>
    Public Property Used() As Boolean
        Get
            Used = False

            If Not (mbValid) Then Exit Property

            Return mbUsed
        End Get
        Set(ByVal Value As Boolean)

            If Not (mbValid) Then Exit Property

            mbUsed = Value
            mbModified = True

        End Set
    End Property

    ''' <summary>Spike抜けTh[ns]</summary>
    Public Property WidthTh() As Integer
        Get
            ' While mbValid is False the getter yields the default 100 instead of the stored
            ' value.
            WidthTh = cnWidthTh

            If Not (mbValid) Then Exit Property

            Return mnWidthTh
        End Get
        Set(ByVal Value As Integer)

            ' Ignored while the data is invalid. No range check is made on the value.
            If Not (mbValid) Then Exit Property

            mnWidthTh = Value
            mbModified = True

        End Set
    End Property

    ''' <summary>Spike抜けTh電圧レベル[mV]</summary>
    Public Property WidthLevel() As Integer
        Get
            WidthLevel = cnWidthLevel

            If Not (mbValid) Then Exit Property

            Return mnWidthLevel
        End Get
        Set(ByVal Value As Integer)

            If Not (mbValid) Then Exit Property

            mnWidthLevel = Value
            mbModified = True

        End Set
    End Property
#End Region

#Region "Event & Delegate [Function & Method]"
    Protected Overrides Sub OnNew()

        On Error GoTo Catch_

        mbUsed = False                              '使用状態
        ' Defaults come from the constants, so a fresh object and a getter in the invalid state
        ' report the same 100.
        mnWidthTh = cnWidthTh
        mnWidthLevel = cnWidthLevel

        Exit Sub

Catch_:
        MyMsgBox(LogPathAtNew, _
                 Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, _
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>レシピファイルの読み込み</summary>
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean 'Override

        On Error GoTo Catch_

        Dim words() As String

        ' The base read runs first because the base section comes before this one in the file. Its
        ' result is kept unless an error occurs below.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        tfp.ReadLine() '=SpikeFalse=

        'N+1行:SpikeFalse,使用区分,Spike抜けTh[ns],Spike抜けTh電圧レベル[mV]
        words = Split(tfp.ReadLine, ",")
        ' words(0) is the SpikeFalse label. Example: the line SpikeFalse,-1,100,100 gives used =
        ' True, a threshold of 100 ns and a level of 100 mV. With fewer than four fields an error
        ' is raised and handled below, and any fields assigned before it keep their new values.
        mbUsed = CBool(words(1))
        mnWidthTh = CInt(words(2))
        mnWidthLevel = CInt(words(3))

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

        Dim strLine As New System.Text.StringBuilder

        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=SpikeFalse=")

        '<<Abstract >>
        '使用状態
        'N行
        'N+1行:SpikeFalse,使用区分,Spike抜けTh[ns],Spike抜けTh電圧レベル[mV]
        strLine.Clear()
        ' CInt(mbUsed) writes -1 for True and 0 for False, and CBool in ReadFrom turns these back
        ' into the flag.
        strLine.Append(String.Format("SpikeFalse,{0},{1},{2}", CInt(mbUsed), mnWidthTh, mnWidthLevel))
        sw.WriteLine(strLine.ToString)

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
    Public Shadows Function Clone() As clsSpikeFalseRmv
        ' All fields are Boolean or Integer, so the member-wise copy shares nothing mutable with
        ' this instance.
        Dim SpikeFalseRmvInfo As clsSpikeFalseRmv

        '値渡し用新インスタンス生成
        SpikeFalseRmvInfo = CType(Me.MemberwiseClone, clsSpikeFalseRmv)

        Return SpikeFalseRmvInfo
    End Function
#End Region

#End Region

End Class
