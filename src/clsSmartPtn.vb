' Keeps a recipe section of used/unused flags, one Boolean per AD channel, and stores it after the
' base recipe data. The constructor and MakeNewRecipe reset every flag to unused. The Used indexer
' reads and edits flags only while the base mbValid flag holds, and each change marks the recipe
' modified. ReadFrom and WriteTo must stay in step: both call the base first, then handle a header
' line and six comma-separated lines of 64 flags each, which carry channels 0 to 383 in order.
Imports Foundation.clsUtility

<Serializable()> _
Public Class clsSmartPtn
    Inherits Recipe.clsRecipeBase
    Implements ICloneable

#Region "Constants & Enumerations & Structures"
#End Region

#Region "Variables"
    ''' <summary>
    ''' One entry per AD channel, indexed from 0. ReadFrom and WriteTo address indices 0 to 383, so
    ''' an array shorter than 384 entries makes them end in their error handlers.
    ''' </summary>
    Private mudtDB(Environment.clsEnvVars.cnADChsMax - 1) As typSmartPtn

    ''' <summary>有効ch指定配列.  option pattern色分け</summary>
    Private Structure typSmartPtn
        Friend bUsed As Boolean
    End Structure
#End Region

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

#Region "Properties [Get & Set]"
    ''' <summary>n番目 ch使用状態</summary>
    Default Public Property Used(ByVal nADCh As Integer) As Boolean
        Get
            ' Returns False rather than the stored flag while the base data is not valid. An index
            ' outside the array raises an error that is not handled here, because the property has
            ' no handler.
            Used = False

            If Not (mbValid) Then Exit Property

            Return mudtDB(nADCh).bUsed
        End Get
        Set(ByVal Value As Boolean)

            ' Writes are dropped while the data is invalid, and mbModified stays unchanged.
            If Not (mbValid) Then Exit Property

            mudtDB(nADCh).bUsed = Value
            mbModified = True

        End Set
    End Property
#End Region

#Region "Event & Delegate [Function & Method]"
    Protected Overrides Sub OnNew()

        On Error GoTo Catch_

        Dim nADCh As Integer

        '全ch「UnUSE」状態
        For nADCh = 0 To UBound(mudtDB)
            mudtDB(nADCh).bUsed = False
        Next

        Exit Sub

Catch_:
        MyMsgBox(LogPathAtNew, _
                 Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, _
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>レシピ名と測定個所を変更する</summary>
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double) 'Override

        On Error GoTo Catch_

        Dim nADCh As Integer

        '全ch「UnUSE」状態
        For nADCh = 0 To UBound(mudtDB)
            mudtDB(nADCh).bUsed = False
        Next

        ' Flags are cleared before the base call, so the new recipe starts with no channel in use.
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

        Dim i As Integer, j As Integer, nCh As Integer
        Dim words() As String

        ' The return value is whatever the base read returned, and it becomes False only if this
        ' method raises an error. Reading goes on even when the base returned False.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        ' The section header is consumed without being checked.
        tfp.ReadLine() '=SmartPtn=

        '<<Abstract >>
        '各SmartPtn使用/不使用:2つずつ６列＋使用有無列
        'N行
        'N+1行:UsedX,0x,1x,2x,...,Ex,Fx            ←X==0番目「Used0」～X==5番目「Used5」
        'N+6行:UsedX,0x,1x,2x,...,Ex,Fx
        nCh = 0
        For i = 0 To 5
            words = Split(tfp.ReadLine, ",")
            For j = 0 To 63
                ' words(0) is the UsedX label, so flags start at words(1). Example: the third line
                ' (i = 2) fills channels 128 to 191. CBool accepts the -1 and 0 that WriteTo
                ' emits. A short or bad line stops the read, and the channels before it keep their
                ' new values.
                mudtDB(nCh).bUsed = CBool(words(j + 1))
                nCh += 1
            Next j
        Next i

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
        Dim i As Integer, j As Integer, nCh As Integer

        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=SmartPtn=")

        '<<Abstract >>
        '各SmartPtn使用/不使用:2つずつ６列＋使用有無列
        'N行
        'N+1行:UsedX,0x,1x,2x,...,Ex,Fx            ←X==0番目「Used0」～X==5番目「Used5」
        'N+6行:UsedX,0x,1x,2x,...,Ex,Fx

        nCh = 0
        For i = 0 To 5
            strLine.Clear()
            strLine.Append(String.Format("Used{0},", i))
            For j = 0 To 63
                ' CInt(True) is -1 in VB, so a used channel is written as -1 and an unused one as
                ' 0.
                strLine.Append(CInt(mudtDB(nCh).bUsed))
                strLine.Append(",")
                nCh += 1
            Next j
            strLine.Remove(strLine.Length - 1, 1)   'ラインの最後に付いたコンマを消す
            sw.WriteLine(strLine.ToString)
        Next i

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
        ' Delegates to the typed Clone below, so both entry points return the same kind of copy.
        Return Clone()
    End Function
#End Region

#Region "自身の内容をコピーして新しく生成されたインスタンスを返す"
    ''' <summary>自身の内容をコピーして新しく生成されたインスタンスを返す</summary>
    Public Shadows Function Clone() As clsSmartPtn
        ' Array.Clone copies the elements by value because typSmartPtn is a structure holding only
        ' a Boolean. Flag changes on the copy therefore never reach this instance.
        Dim SmartPtnInfo As clsSmartPtn

        '値渡し用新インスタンス生成
        SmartPtnInfo = CType(Me.MemberwiseClone, clsSmartPtn)

        'データ配列(固定長[=Static配列])を値渡し
        '=> (固定長[=Static配列])はMemberwiseCloneでは値渡しされないため
        SmartPtnInfo.mudtDB = CType(Me.mudtDB.Clone, typSmartPtn())

        Return SmartPtnInfo
    End Function
#End Region

#End Region

End Class
