' Keeps a three-value recipe section (an enable flag, a change threshold and a width limit) in
' private fields. The constants 0.5 and 10 serve both as the values OnNew loads and as what the
' getters return while the object is not valid. ReadFrom and WriteTo extend the base class's
' stream: they always handle the base part first, then a heading line and one comma line that
' starts with a label.
Imports Foundation.clsUtility

Public Class clsFalseRmvByLH
    Inherits clsRecipeBase
    Implements ICloneable

    Private Const cfChangeTh As Single = 0.5F
    Private Const cnWidthLimit As Short = 10
    Private mbUsed As Boolean
    Private mfChangeTh As Single
    ''' <summary>
    ''' The width limit is stored as Short although the property exposes it as Integer.
    ''' </summary>
    Private mnWidthLimit As Short

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    '状態
    Public Property Used() As Boolean
        Get
            Dim bData As Boolean = False
            ' While the object is not valid, Exit Property yields False and the setter discards
            ' the value.
            If mbValid = False Then Exit Property
            bData = mbUsed
            Return bData
        End Get
        Set(value As Boolean)
            If mbValid = False Then Exit Property
            mbUsed = value
            mbModified = True
        End Set
    End Property

    'データ
    Public Property ChangeTh() As Single
        Get
            Dim fData As Single = cfChangeTh
            If mbValid = False Then Return fData
            fData = mfChangeTh
            Return fData
        End Get
        Set(value As Single)
            If mbValid = False Then Exit Property
            mfChangeTh = value
            mbModified = True
        End Set
    End Property
    Public Property WidthLimit() As Integer
        Get
            Dim nData As Integer = cnWidthLimit
            If mbValid = False Then Return nData
            nData = mnWidthLimit
            Return nData
        End Get
        Set(value As Integer)
            If mbValid = False Then Exit Property
            ' CShort narrows the Integer, so a value outside -32768 to 32767 raises
            ' OverflowException to the caller, since this property has no error handler.
            mnWidthLimit = CShort(value)
            mbModified = True
        End Set
    End Property

    Protected Overrides Sub OnNew()
        On Error GoTo HandleErr

        mbUsed = False
        mfChangeTh = cfChangeTh
        mnWidthLimit = cnWidthLimit

        Exit Sub

HandleErr:
        Const csFUNC_NAME As String = ".OnNew"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Friend Overrides Function ReadFrom(ByRef tfp As IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo HandleErr

        Dim bRet As Boolean = True
        Dim sLines As String()

        ' The base section precedes this one. There is no version check, so every stream read here
        ' must contain the heading and data lines.
        bRet = MyBase.ReadFrom(tfp, nVersion)

        '見出し↓
        tfp.ReadLine()

        ' "FalseRmvByLH,used,threshold,width limit", as WriteTo writes it.
        sLines = Split(tfp.ReadLine, ",")

        ' Index 0 holds the label and is skipped. For example, "FalseRmvByLH,-1,0.5,10" gives True
        ' (the flag was written as -1), 0.5 and 10. A missing field or a bad number goes to
        ' HandleErr.
        mbUsed = CBool(sLines(1))
        mfChangeTh = CSng(sLines(2))
        mnWidthLimit = CShort(sLines(3))

        Return bRet

HandleErr:
        ' The error is reported through MyMsgBox and the read reports failure with False.
        ReadFrom = False
        Const csFUNC_NAME As String = ".ReadFrom"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo HandleErr
        Dim sb As New Text.StringBuilder()
        Dim bRet As Boolean

        bRet = MyBase.WriteTo(sw)

        sw.WriteLine("=FalseRmvByLH=")

        sb.Clear()
        ' The leading label is why ReadFrom starts at index 1, and CInt writes True as -1.
        sb.Append(String.Format("FalseRmvByLH,{0},{1},{2}", CInt(mbUsed), mfChangeTh, _
                                                        mnWidthLimit))
        sw.WriteLine(sb.ToString)

        Return bRet

HandleErr:
        WriteTo = False
        Const csFUNC_NAME As String = ".WriteTo"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    'コピー
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public Shadows Function Clone() As clsFalseRmvByLH
        Dim obj As clsFalseRmvByLH = CType(Me.MemberwiseClone, clsFalseRmvByLH)
        Return obj
    End Function
End Class
