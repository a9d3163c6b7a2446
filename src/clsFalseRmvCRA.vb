Imports Foundation.clsUtility

''' <summary>
''' Section for false-detection removal CRA. It holds only the enable flag.
''' </summary>
Public Class clsFalseRmvCRA
    Inherits clsRecipeBase
    Implements ICloneable

    ''' <summary>
    ''' Enable flag for the section; it is reset to False by OnNew, read and written through Used
    ''' only while mbValid is True, and stored as one CSV line by WriteTo.
    ''' </summary>
    Private mbUsed As Boolean

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' The base constructor runs first, and then OnNew resets mbUsed to False.
        OnNew()
    End Sub

    '状態
    Public Property Used() As Boolean
        Get
            ' When the section is not valid, Exit Property returns False, and the setter
            ' ignores the assignment.
            Dim bData As Boolean = False
            If mbValid = False Then Exit Property
            bData = mbUsed
            Return bData
        End Get
        Set(value As Boolean)
            If mbValid = False Then Exit Property
            mbUsed = value
            ' Any assignment made while the section is valid sets mbModified, even when the value
            ' is unchanged.
            mbModified = True
        End Set
    End Property

    Protected Overrides Sub OnNew()
        On Error GoTo HandleErr

        mbUsed = False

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

        ' The base result is kept in bRet, but this section's lines are read whatever it returns,
        ' so the base lines must come before this section.
        bRet = MyBase.ReadFrom(tfp, nVersion)

        '見出し↓
        tfp.ReadLine()

        ' "FalseRmvCRA,used", as WriteTo writes it.
        sLines = Split(tfp.ReadLine, ",")

        ' CBool turns the "-1" or "0" that WriteTo writes back into True or False; a line with no
        ' comma makes sLines(1) out of range, which jumps to HandleErr.
        mbUsed = CBool(sLines(1))

        Return bRet

HandleErr:
        ' After an error mbUsed keeps whatever value it had before, and the caller gets False.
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

        ' The heading follows the base section's output, which is the order ReadFrom needs, since
        ' it discards one line as this heading.
        sw.WriteLine("=FalseRmvCRA=")

        sb.Clear()
        ' Written as "FalseRmvCRA,-1" when enabled and "FalseRmvCRA,0" when not.
        sb.Append(String.Format("FalseRmvCRA,{0}", CInt(mbUsed)))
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
        ' Delegates to the typed Clone so both entry points give the same copy.
        Return Clone()
    End Function

    Public Shadows Function Clone() As clsFalseRmvCRA
        ' MemberwiseClone makes a shallow copy.
        Dim obj As clsFalseRmvCRA = CType(Me.MemberwiseClone, clsFalseRmvCRA)
        ' The Boolean flag and the mbValid and mbModified states are copied by value, so setting
        ' Used on the clone leaves the original unchanged.
        Return obj
    End Function
End Class
