' Keeps, for each analog channel, an enable flag, a min/max mode and a width, and saves or loads
' them as a recipe text section. Clear resets every channel to off, mode MinPMaxP and width 100;
' OnNew calls it after the constructor sizes the table, and MakeNewRecipe calls it before handing
' on to the base class. The indexed properties act on one channel, fall back to fixed values while
' mbValid is False and set mbModified on writes. WriteTo and ReadFrom share one layout: a header
' line, then six lines each of Used, Way and Width, 64 values per line after a label.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports Foundation.clsUtility

<Serializable()> Public Class clsMinMax
    Inherits clsRecipeBase
    Implements System.ICloneable

#Region "Type definitions"

    ''' <summary>
    ''' The trailing numbers are the integer values written to and read from the recipe text.
    ''' </summary>
    Public Enum enuWay As Integer
        MinMax          '0
        MinMaxP         '1
        MinPMax         '2
        MinPMaxP        '3
    End Enum

    Private Structure typMinMax
        ''' <summary>
        ''' Kept as an Integer: the setter stores -1 or 0, and the getter treats any nonzero value
        ''' as enabled, so a file value such as 1 still reads as True.
        ''' </summary>
        Dim nUsed As Integer
        Dim enmWay As enuWay
        Dim fWidth As Single
    End Structure

#End Region

    Dim mudtMinMax() As typMinMax

    Default Public Property Used(ByVal nADCh As Integer) As Boolean
        Get
            Used = False
            If mbValid = False Then Exit Property

            Used = (mudtMinMax(nADCh).nUsed <> 0)
        End Get
        Set(ByVal Value As Boolean)
            If mbValid = False Then Exit Property

            mudtMinMax(nADCh).nUsed = If(Value, -1, 0)
            mbModified = True
        End Set
    End Property

    Public Property Way(ByVal nADCh As Integer) As enuWay
        Get
            ' While mbValid is False this returns MinMax, which differs from the MinPMaxP that
            ' Clear assigns to every channel.
            Way = enuWay.MinMax
            If mbValid = False Then Exit Property

            Way = mudtMinMax(nADCh).enmWay
        End Get
        Set(ByVal Value As enuWay)
            If mbValid = False Then Exit Property

            mudtMinMax(nADCh).enmWay = Value
            mbModified = True
        End Set
    End Property

    Public Property Width(ByVal nADCh As Integer) As Single
        Get
            ' The fallback of 100 matches the width Clear assigns.
            Width = 100
            If mbValid = False Then Exit Property

            Width = mudtMinMax(nADCh).fWidth
        End Get
        Set(ByVal Value As Single)
            If mbValid = False Then Exit Property

            mudtMinMax(nADCh).fWidth = Value
            mbModified = True
        End Set
    End Property

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' Must come before OnNew, since Clear iterates up to UBound of this array.
        ReDim mudtMinMax(Environment.clsEnvVars.cnADChsMax - 1)
        OnNew()
    End Sub

    Protected Overrides Sub OnNew()
        On Error GoTo err_

        Clear()

        Exit Sub

err_:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo err_

        ' Channel settings are reset before the base class builds its part of the new recipe; an
        ' error here skips the base call and only shows the message.
        Clear()

        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        Exit Sub

err_:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub


    Friend Overrides Function ReadFrom(ByRef tfp As StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo err_

        Dim bln As Boolean
        bln = MyBase.ReadFrom(tfp, nVersion)

        Dim s As String
        Dim strarr() As String

        ' Skips the "=MinMax=" header line written by WriteTo.
        s = tfp.ReadLine

        Dim j As Integer
        Dim i As Integer
        Dim k As Integer

        k = 0
        For i = 0 To 5
            strarr = Split(tfp.ReadLine, ",")
            For j = 0 To 63
                ' nUsed is kept exactly as read, so whatever integer the file holds is written
                ' back unchanged by WriteTo.
                mudtMinMax(k).nUsed = CInt(strarr(j + 1))
                k += 1
            Next
        Next

        k = 0
        For i = 0 To 5
            strarr = Split(tfp.ReadLine, ",")
            For j = 0 To 63
                ' The cast does not check range, so a value such as 7 is stored even though no
                ' enuWay member has it.
                mudtMinMax(k).enmWay = CType(CInt(strarr(j + 1)), enuWay)
                k += 1
            Next
        Next

        k = 0
        For i = 0 To 5
            strarr = Split(tfp.ReadLine, ",")
            For j = 0 To 63
                ' CSng parses with the current culture, as SB.Append formats with it in WriteTo,
                ' so a file written under one decimal separator may not parse under another.
                mudtMinMax(k).fWidth = CSng(strarr(j + 1))
                k += 1
            Next
        Next


        Return bln

' Reached on any conversion or index failure; channels read so far keep their new values and False
' is returned.
err_:
        bln = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Return bln
    End Function

    Friend Overrides Function WriteTo(ByRef sw As StreamWriter) As Boolean
        On Error GoTo err_

        Dim bln As Boolean
        Dim SB As New System.Text.StringBuilder

        bln = MyBase.WriteTo(sw)

        Dim i, j As Integer
        sw.WriteLine("=MinMax=")

        Dim k As Integer
        k = 0
        For i = 0 To 5
            SB.Clear()
            SB.Append(String.Format("Used{0},", i))
            For j = 0 To 63
                ' The raw Integer is written, so a channel enabled through the Used property
                ' appears as -1.
                SB.Append(mudtMinMax(k).nUsed)
                SB.Append(",")
                k += 1
            Next
            SB.Remove(SB.Length - 1, 1)
            sw.WriteLine(SB.ToString)
        Next

        k = 0
        For i = 0 To 5
            SB.Clear()
            SB.Append(String.Format("Way{0},", i))
            For j = 0 To 63
                ' Written as the enum's integer value, for example 3 for MinPMaxP.
                SB.Append(CInt(mudtMinMax(k).enmWay))
                SB.Append(",")
                k += 1
            Next
            SB.Remove(SB.Length - 1, 1)
            sw.WriteLine(SB.ToString())
        Next

        k = 0
        For i = 0 To 5
            SB.Clear()
            SB.Append(String.Format("Width{0},", i))
            For j = 0 To 63
                SB.Append(mudtMinMax(k).fWidth)
                SB.Append(",")
                k += 1
            Next
            ' Removes the comma after the 64th value; the label's comma ensures one exists.
            SB.Remove(SB.Length - 1, 1)
            sw.WriteLine(SB.ToString)
        Next

        Return bln

err_:
        bln = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Return bln
    End Function

    Public Sub Clear()
        On Error GoTo err_

        Dim i As Integer
        For i = 0 To UBound(mudtMinMax)
            With mudtMinMax(i)
                .nUsed = 0
                .enmWay = enuWay.MinPMaxP
                .fWidth = 100
            End With
        Next
        Exit Sub

err_:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".Clear[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub


#Region "ICloneable Members"

    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    Public Shadows Function Clone() As clsMinMax
        Dim inst As clsMinMax
        inst = CType(Me.MemberwiseClone(), clsMinMax)

        ' Array.Clone copies the value-type entries, giving the clone its own settings after
        ' MemberwiseClone shared the reference.
        inst.mudtMinMax = CType(mudtMinMax.Clone(), typMinMax())

        Return inst
    End Function

#End Region

End Class
