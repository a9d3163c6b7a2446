' Holds a single used/unused flag as a recipe section and stores it after the base recipe data.
' OnNew and MakeNewRecipe both go through Clear to reset the flag to False. The Used property
' reads and writes the flag only while the base mbValid flag holds. WriteTo always appends the
' section, but ReadFrom reads it only for recipe versions 1025 and later and otherwise resets the
' flag, so older files load with the flag off.
Imports Foundation.clsUtility

<Serializable()> _
Public Class clsSum
    Inherits Recipe.clsRecipeBase
    Implements ICloneable

#Region "Constants & Enumerations & Structures"
#End Region

#Region "Variables"
    ''' <summary>
    ''' Wrapped in a structure, so the flag is held by value and copied together with the instance.
    ''' </summary>
    Private mudtSum As typSum
    Private Structure typSum

        ''' <summary>センサー使用状態</summary>
        Friend bUsed As Boolean
    End Structure
#End Region

#Region "Properties [Get & Set]"
    ''' <summary>センサー使用状態</summary>
    Public Property Used() As Boolean
        Get
            ' False is returned whenever the base data is invalid, whatever flag is stored.
            Used = False

            If Not (mbValid) Then Exit Property

            Return mudtSum.bUsed
        End Get
        Set(ByVal Value As Boolean)

            If Not (mbValid) Then Exit Property

            mudtSum.bUsed = Value
            mbModified = True

        End Set
    End Property
#End Region

#Region "Event & Delegate [Function & Method]"
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        Call OnNew()
    End Sub

    Protected Overrides Sub OnNew()

        On Error GoTo Catch_

        Call Clear()   '加算結果クリア

        Exit Sub

Catch_:
        MyMsgBox(LogPathAtNew, _
                 Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, _
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>レシピ内容初期化</summary>
    Private Sub Clear()

        ' A shared reset used by OnNew, by MakeNewRecipe and by the old-version branch of
        ' ReadFrom.
        mudtSum.bUsed = False                                               'センサー使用状態

    End Sub

    ''' <summary>レシピ名と測定個所を変更する</summary>
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double) 'Override

        On Error GoTo Catch_

        ' Cleared before the base call, so the new recipe starts with the flag off.
        Call Clear()   '加算結果クリア

        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)

        Exit Sub

Catch_:
        MyMsgBox(LogPathAtNew, _
                 Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, _
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>レシピファイルの読み込み(本メソッドだけ生成時 or 編集中レシピの読込で使われる）</summary>
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean 'Override

        On Error GoTo Catch_

        Dim words() As String

        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        ' Example: with nVersion 1024 no lines are consumed here and the flag is cleared. With
        ' nVersion 1025 the header and the Used line are consumed. Either way the return value is
        ' still the base read's result unless an error occurs.
        If (1025 <= nVersion) Then
            tfp.ReadLine() '=Summation=

            '<<Abstract >>
            'N行
            'N+1行:Used,使用区分
            words = Split(tfp.ReadLine, ",")
            ' words(0) is the Used label. CBool turns the -1 or 0 written by WriteTo back into the
            ' flag.
            mudtSum.bUsed = CBool(words(1))

        Else
            '加算結果クリア
            Call Clear()
        End If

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

        sw.WriteLine("=Summation=")

        '<<Abstract >>
        'N行
        'N+1行:Used,使用区分
        strLine.Clear()
        ' CInt(True) is -1, so the line reads Used,-1 when the flag is set and Used,0 otherwise.
        strLine.Append(String.Format("Used,{0}", CInt(mudtSum.bUsed)))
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
    Public Shadows Function Clone() As clsSum
        ' typSum is a structure of one Boolean, so the member-wise copy already duplicates it by
        ' value.
        Dim SumInfo As clsSum

        '値渡し用新インスタンス生成
        SumInfo = CType(Me.MemberwiseClone, clsSum)

        Return SumInfo
    End Function
#End Region

#End Region

End Class
