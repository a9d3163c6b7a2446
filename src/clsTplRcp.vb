' Stores one recipe setting, the number of instruments that measure a cell, as an enuADChsPerCell
' value that defaults to OneInstrument. OnNew sets the default at construction and again at the
' start of every ReadFrom. As a result, a recipe older than version 1017, which has no section for
' this setting, loads with the default. WriteTo always appends the header and a SenUsage line
' after the base data.
Imports Environment.clsEnvVars
Imports Foundation.clsUtility

Public Class clsTplRcp
    Inherits Recipe.clsRecipeBase
    Implements ICloneable

#Region "Constants & Enumerations & Structures"
#End Region

#Region "Variables"
    Private menmADChsPerCell As enuADChsPerCell  'Cell を測定する測定機数
#End Region

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

#Region "Properties [Get & Set]"
    ''' <summary>Cell を測定する測定機数</summary>
    Public Property ADChsPerCell() As enuADChsPerCell
        Get
            ' When the base data is invalid the getter reports OneInstrument, the same value OnNew
            ' assigns.
            ADChsPerCell = enuADChsPerCell.OneInstrument

            If Not (mbValid) Then Exit Property

            Return menmADChsPerCell
        End Get
        Set(ByVal Value As enuADChsPerCell)

            If Not (mbValid) Then Exit Property

            menmADChsPerCell = Value
            mbModified = True

        End Set
    End Property
#End Region

#Region "Event & Delegate [Function & Method]"
    Protected Overrides Sub OnNew()

        On Error GoTo Catch_

        menmADChsPerCell = enuADChsPerCell.OneInstrument '１機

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

        ' The reset comes after the base read and before the version check, so a value from an
        ' earlier load never survives an old-format read.
        Call OnNew()

        ' Example: with nVersion 1016 the default stays and no lines are consumed. With nVersion
        ' 1017 two lines are read. In both cases the result is the base read's result unless an
        ' error occurs.
        If (nVersion < 1017) Then Exit Function

        tfp.ReadLine() '=TemplateRcp=

        '<<Abstract >>
        'N行
        'N+1行:SenUsage,Cell を測定する測定機数[1..4][機数]
        words = Split(tfp.ReadLine, ",")
        ' words(0) is the SenUsage label. The second field becomes an integer and is cast to the
        ' enumeration as it stands. A non-numeric field raises an error, and the value set by
        ' OnNew remains.
        menmADChsPerCell = CType(CInt(words(1)), enuADChsPerCell)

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

        sw.WriteLine("=TemplateRcp=")

        '<<Abstract >>
        'N行
        'N+1行:SenUsage,Cell を測定する測定機数[1..4][機数]
        sw.WriteLine("SenUsage,{0}", CInt(menmADChsPerCell))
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
    Public Shadows Function Clone() As clsTplRcp
        ' The only field is an enumeration value, so the member-wise copy is independent of this
        ' instance.
        Dim TplRcpInfo As clsTplRcp

        '値渡し用新インスタンス生成
        TplRcpInfo = CType(Me.MemberwiseClone, clsTplRcp)

        Return TplRcpInfo
    End Function
#End Region

#End Region

End Class
