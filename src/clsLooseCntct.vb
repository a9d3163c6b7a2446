' Holds one loose-contact recipe section: a used flag, a change threshold and two width
' thresholds. OnNew sets their defaults. While mbValid is False, the getters return those default
' constants and the setters ignore writes; otherwise a setter marks mbModified. WriteTo writes the
' base data, then a "=LooseCntct=" header and one comma-separated line, and ReadFrom reads them
' back in the same order. Clone gives the copy its own width array.
Option Strict On

Imports System.IO

Imports Foundation

Public Class clsLooseCntct
    Inherits clsRecipeBase
    Implements ICloneable

    Private mbUsed As Boolean
    Private mnChangeTh As Integer

    Const cChangeRate As Integer = 20
    Const cWidthTh0 As Integer = 1
    Const cWidthTh1 As Integer = 2
    ''' <summary>
    ''' Holds two elements, indices 0 and 1; an index outside that range throws while valid.
    ''' </summary>
    Private mnWidthTh(1) As Integer

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    Public Property Used() As Boolean
        Get
            If mbValid = False Then Return False
            Return mbUsed
        End Get
        Set(ByVal value As Boolean)
            If mbValid = False Then Exit Property
            mbUsed = value
            mbModified = True
        End Set
    End Property

    Public Property ChangeTh() As Integer
        Get
            If mbValid = False Then Return cChangeRate
            Return mnChangeTh
        End Get
        Set(ByVal value As Integer)
            If mbValid = False Then Exit Property
            mnChangeTh = value
            mbModified = True
        End Set
    End Property

    Default Public Property WidthTh(nIdx As Integer) As Integer
        Get
            ' IIf returns Object, hence CInt; any nonzero index yields cWidthTh1 here.
            If mbValid = False Then Return CInt(IIf(nIdx = 0, cWidthTh0, cWidthTh1))
            Return mnWidthTh(nIdx)
        End Get
        Set(ByVal value As Integer)
            If mbValid = False Then Exit Property
            mnWidthTh(nIdx) = value
            mbModified = True
        End Set
    End Property

    Protected Overrides Sub OnNew()
        On Error GoTo L_Exit

        mbUsed = False
        mnChangeTh = cChangeRate
        mnWidthTh(0) = cWidthTh0
        mnWidthTh(1) = cWidthTh1

        Exit Sub
L_Exit:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description,
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ExitError
        Dim Wk() As String

        ' The base result is returned unless a later step fails.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)
        tfp.ReadLine()  ' =LooseCntct=
        ' "LooseCntct,flag,change threshold,width 0,width 1", as WriteTo writes it.
        Wk = Split(tfp.ReadLine(), ",")
        ' Fields are positional after the leading tag; a short or non-numeric line jumps to
        ' ExitError with earlier fields already overwritten.
        mbUsed = CBool(Wk(1))
        mnChangeTh = CInt(Wk(2))
        mnWidthTh(0) = CInt(Wk(3))
        mnWidthTh(1) = CInt(Wk(4))

        Exit Function
ExitError:
        ReadFrom = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description,
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ExitError
        Dim sb As New System.Text.StringBuilder
        Dim res As Boolean

        res = MyBase.WriteTo(sw)
        sw.WriteLine("=LooseCntct=")
        'mbUsed, mnChangeTh, mnWidthTh()

        sb.Clear()
        ' CInt(True) is -1 in VB, so defaults write "LooseCntct,0,20,1,2" and a used section
        ' writes -1, which CBool reads back as True.
        sb.Append(String.Format("LooseCntct,{0},{1},{2},{3}", CInt(mbUsed), mnChangeTh, _
                                mnWidthTh(0), mnWidthTh(1)))
        sw.WriteLine(sb.ToString)

        ' Returning here keeps control out of the error handler below.
        Return res
ExitError:
        WriteTo = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description,
                 My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

#Region " ICloneable Members "

    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        ' Forwards to the typed Clone so both entry points copy the same way.
        Return Clone()
    End Function

    Public Shadows Function Clone() As clsLooseCntct
        Dim cp As clsLooseCntct = DirectCast(MyBase.MemberwiseClone(), clsLooseCntct)

        ' MemberwiseClone shares the array reference, so without this the copy's WidthTh setter
        ' would also change the original.
        cp.mnWidthTh = DirectCast(mnWidthTh.Clone(), Integer())

        Return cp
    End Function

#End Region

End Class
