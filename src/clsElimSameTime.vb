' Keeps four settings as one recipe section: a flag, a threshold rate, a count of ADs and a
' maximum defect count. The defaults are off, 0.5, 3 and 10, applied by OnNew and again by
' MakeNewRecipe. While the inherited mbValid flag is False, the getters return these defaults and
' the setters ignore writes. The file layout depends on version: before 1011 there is no section,
' 1011 and 1012 hold three fields, and 1013 onward adds the defect count. WriteTo always writes
' all four fields, producing the newest layout.
Option Strict On

Imports System.IO
Imports Foundation

<Serializable()> Public Class clsElimSameTime : Inherits clsRecipeBase : Implements ICloneable
    Private Structure typDB
        Friend bUsed As Boolean
        Friend fRateOfTh As Single
        Friend nNoOfADs As Integer
        Friend nMaxNoOfDfcts As Integer
    End Structure

    Private mudtDB As typDB
    ''' <summary>
    ''' These values serve as the getter fallbacks and are also the values OnNew and MakeNewRecipe
    ''' reset to, so both kinds of default stay equal.
    ''' </summary>
    Private Const cfRate As Single = 0.5F
    Private Const cnMaxNoOfDfcts As Integer = 10

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    Public Property Used() As Boolean
        Get
            Dim bWk As Boolean = False
            If (mbValid = False) Then
            Else
                bWk = mudtDB.bUsed
            End If
            Return bWk
        End Get
        Set(ByVal bValue As Boolean)
            If (mbValid = False) Then Exit Property

            mudtDB.bUsed = bValue
            mbModified = True
        End Set
    End Property
    Public Property RateOfTh() As Single
        Get
            Dim fRate As Single = cfRate
            If (mbValid = False) Then
            Else
                fRate = mudtDB.fRateOfTh
            End If
            Return fRate
        End Get
        Set(ByVal fValue As Single)
            If (mbValid = False) Then Exit Property

            mudtDB.fRateOfTh = fValue
            mbModified = True
        End Set
    End Property
    Public Property NoOfADs() As Integer
        Get
            ' The literal 3 is repeated in OnNew and MakeNewRecipe, so all three places must be
            ' changed together.
            Dim nWk As Integer = 3
            If (mbValid = False) Then
            Else
                nWk = mudtDB.nNoOfADs
            End If
            Return nWk
        End Get
        Set(ByVal nValue As Integer)
            If (mbValid = False) Then Exit Property

            mudtDB.nNoOfADs = nValue
            mbModified = True
        End Set
    End Property
    Public Property MaxNoOfDfcts() As Integer
        Get
            Dim nWk As Integer = cnMaxNoOfDfcts
            If (mbValid = False) Then
            Else
                nWk = mudtDB.nMaxNoOfDfcts
            End If
            Return nWk
        End Get
        Set(ByVal nValue As Integer)
            If (mbValid = False) Then Exit Property

            mudtDB.nMaxNoOfDfcts = nValue
            mbModified = True
        End Set
    End Property

    Protected Overrides Sub OnNew()
        On Error GoTo L0
        mudtDB.bUsed = False
        mudtDB.fRateOfTh = cfRate
        mudtDB.nNoOfADs = 3
        mudtDB.nMaxNoOfDfcts = cnMaxNoOfDfcts
        Exit Sub
L0:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo L0
        ' Resets the settings before the base reset, matching OnNew.
        mudtDB.bUsed = False
        mudtDB.fRateOfTh = cfRate
        mudtDB.nNoOfADs = 3
        mudtDB.nMaxNoOfDfcts = cnMaxNoOfDfcts

        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)

        Exit Sub
L0:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo L0
        ReadFrom = True

        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        ' Files older than 1011 have no section, so the settings keep their current values and the
        ' result is the base read's.
        If nVersion < 1011 Then
            Exit Function
        Else
            tfp.ReadLine()
            Dim Wk() As String = Split(tfp.ReadLine(), ",")
            Me.mudtDB.bUsed = CBool(Wk(0))
            Me.mudtDB.fRateOfTh = CSng(Wk(1))
            Me.mudtDB.nNoOfADs = CInt(Wk(2))
            ' Files at 1011 or 1012 have only three fields, so MaxNoOfDfcts keeps the value it had
            ' before the read.
            If 1013 <= nVersion Then
                Me.mudtDB.nMaxNoOfDfcts = CInt(Wk(3))
            End If
        End If
        Exit Function
L0:
        ReadFrom = False

        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo L0

        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=ElimSameTime=")

        ' Field order matches ReadFrom's indices 0 to 3. The flag goes out as -1 or 0 through
        ' CInt.
        sw.WriteLine("{0},{1},{2},{3}", CInt(Me.mudtDB.bUsed), Me.mudtDB.fRateOfTh, Me.mudtDB.nNoOfADs, Me.mudtDB.nMaxNoOfDfcts)

        Exit Function
L0:
        WriteTo = False

        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function
    ''' <summary>
    ''' Every typDB field is a value type stored by value, so the member-wise copy already gives the
    ''' clone its own settings.
    ''' </summary>
    Public Function Clone() As clsElimSameTime
        Dim oClone As clsElimSameTime = CType(Me.MemberwiseClone(), clsElimSameTime)
        Return oClone
    End Function
End Class
