' Stores a flag, an interval and a range as one recipe section. The defaults are off, 24000 and
' 1000, set both in OnNew and in MakeNewRecipe. WriteTo adds a header and one
' "flag,interval,range" line after the base section. ReadFrom reads that line only for file
' versions 1005 and above, so older files leave the values the object already held. While the
' inherited mbValid flag is False, the getters return the defaults.
Option Strict On

Imports System.IO
Imports Foundation

<Serializable()> Public Class clsElimRedundant : Inherits clsRecipeBase : Implements ICloneable
    Private Structure typDB
        Friend bUsed As Boolean
        Friend nInterval As Integer
        Friend nRange As Integer
    End Structure

    Private mudtDB As typDB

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
    ''' <summary>
    ''' The getter falls back to 24000 while mbValid is False. The setter stores the value and sets
    ''' mbModified without looking at mbValid.
    ''' </summary>
    Public Property Interval() As Integer
        Get
            Dim nWk As Integer = 24000
            If (mbValid = False) Then
            Else
                nWk = mudtDB.nInterval
            End If
            Return nWk
        End Get
        Set(ByVal nValue As Integer)
            mudtDB.nInterval = nValue
            mbModified = True
        End Set
    End Property
    ''' <summary>
    ''' Follows the same pattern as Interval, with a fallback of 1000.
    ''' </summary>
    Public Property Range() As Integer
        Get
            Dim nWk As Integer = 1000
            If (mbValid = False) Then
            Else
                nWk = mudtDB.nRange
            End If
            Return nWk
        End Get
        Set(ByVal nValue As Integer)
            mudtDB.nRange = nValue
            mbModified = True
        End Set
    End Property

    Protected Overrides Sub OnNew()
        On Error GoTo L0
        mudtDB.bUsed = False
        mudtDB.nInterval = 24000
        mudtDB.nRange = 1000
        Exit Sub
L0:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo L0
        ' Resets to the same defaults as OnNew before the base reset.
        mudtDB.bUsed = False
        mudtDB.nInterval = 24000
        mudtDB.nRange = 1000

        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)

        Exit Sub
L0:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo L0
        ReadFrom = True

        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        ' Versions before 1005 carry no section, so no more lines are read and the result is
        ' whatever the base read returned.
        If nVersion < 1005 Then
            Exit Function
        Else
            tfp.ReadLine()
            Dim Wk() As String = Split(tfp.ReadLine(), ",")
            ' The fields follow the order WriteTo uses. A conversion error jumps to L0, so fields
            ' assigned before it keep their new values while the result becomes False.
            Me.mudtDB.bUsed = CBool(Wk(0))
            Me.mudtDB.nInterval = CInt(Wk(1))
            Me.mudtDB.nRange = CInt(Wk(2))
        End If
        Exit Function
L0:
        ReadFrom = False

        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo L0

        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=ElimRedundant=")

        ' CInt writes True as -1, which ReadFrom's CBool turns back into True.
        sw.WriteLine("{0},{1},{2}", CInt(Me.mudtDB.bUsed), Me.mudtDB.nInterval, Me.mudtDB.nRange)

        Exit Function
L0:
        WriteTo = False

        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function
    ''' <summary>
    ''' typDB holds only value fields and is stored by value, so MemberwiseClone alone gives the
    ''' clone independent settings.
    ''' </summary>
    Public Function Clone() As clsElimRedundant
        Dim oClone As clsElimRedundant = CType(Me.MemberwiseClone(), clsElimRedundant)
        Return oClone
    End Function
End Class
