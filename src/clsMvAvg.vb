' Holds per-channel moving-average settings (enable flag, averaging span, repeat count) and turns
' the span into sample counts, alongside a cached Gaussian array. NoOfAvrg and NoOfAvrg2 divide
' the span by a caller's nSP, the second also by a per-order divisor and forced odd. Gaussian
' recomputes its array through clsHEF.CalcGaussian only when one of its three inputs changes and
' always hands out a copy. OnNew and MakeNewRecipe reset every channel to off, span 1 and count 1;
' the setters respect mbValid and set mbModified. WriteTo and ReadFrom share a header line plus
' six lines each of Used, MvAvrg and NoOfTimes, 64 values per line after a label.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports Foundation.clsUtility

<Serializable()> Public Class clsMvAvg
    Inherits clsRecipeBase
    Implements System.ICloneable

#Region "Type definitions"

    Friend Structure typMvAvg
        Dim bUsed As Boolean
        Dim fAvrgSpan As Single
        Dim nNoOfTimes As Int16
    End Structure

#End Region

    Private mudtMvAvg() As typMvAvg
    ''' <summary>
    ''' Divisors for NoOfAvrg2, indexed by nOrder 0 to 2.
    ''' </summary>
    Private mfDiv() As Single = {1, 1.5, 2.5}

    Default Public Property Used(ByVal nADCh As Integer) As Boolean
        Get
            Used = False
            If mbValid = False Then Exit Property

            Used = mudtMvAvg(nADCh).bUsed
        End Get
        Set(ByVal Value As Boolean)
            If mbValid = False Then Exit Property

            mudtMvAvg(nADCh).bUsed = Value
            mbModified = True
        End Set
    End Property

    Public ReadOnly Property NoOfAvrg(ByVal nADCh As Integer, ByVal nSP As Integer) As Integer
        Get
            NoOfAvrg = 1
            If mbValid = False Then Exit Property

            ' Span divided by nSP, rounded with halves away from zero: span 10 with nSP 4 gives
            ' 2.5, so 3. An nSP of 0 gives an infinite quotient and CInt then throws.
            NoOfAvrg = CInt(Math.Round(mudtMvAvg(nADCh).fAvrgSpan / nSP, MidpointRounding.AwayFromZero))
        End Get
    End Property

    Public ReadOnly Property NoOfAvrg2(ByVal nADCh As Integer, ByVal nOrder As Integer, ByVal nSP As Integer) As Integer
        Get
            Dim n As Integer
            NoOfAvrg2 = 1
            If mbValid = False Then Exit Property
            ' An nOrder outside 0 to 2 leaves the result at 1.
            If (0 <= nOrder) AndAlso (UBound(mfDiv) >= nOrder) Then
                ' With span 10 and nSP 2: order 0 gives 5, order 1 gives 10/2/1.5 = 3.33, rounded
                ' to 3, and order 2 gives exactly 2.
                n = CInt(Math.Round(mudtMvAvg(nADCh).fAvrgSpan / nSP / mfDiv(nOrder), MidpointRounding.AwayFromZero))
                ' Even counts are raised to the next odd value, so order 2 above yields 3 and a
                ' rounded 0 yields 1; the result is therefore always odd.
                If (n Mod 2) = 0 Then
                    n += 1
                End If
                NoOfAvrg2 = n
            End If
        End Get
    End Property

    Public Property AvrgSpan(ByVal nADCh As Integer) As Single
        Get
            AvrgSpan = 1
            If mbValid = False Then Exit Property

            AvrgSpan = mudtMvAvg(nADCh).fAvrgSpan
        End Get
        Set(ByVal value As Single)
            If mbValid = False Then Exit Property

            mudtMvAvg(nADCh).fAvrgSpan = value
            mbModified = True
        End Set
    End Property

    Public Property NoOfTimes(ByVal nADCh As Integer) As Integer
        Get
            NoOfTimes = 1
            If mbValid = False Then Exit Property

            NoOfTimes = mudtMvAvg(nADCh).nNoOfTimes
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property

            mudtMvAvg(nADCh).nNoOfTimes = CShort(Value)
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' Inputs that produced mdGaussian, compared on each read to decide whether the cached array
    ''' still matches.
    ''' </summary>
    Private mudtParam As clsHEF.typParam
    Private mdGaussian() As Double
    Public ReadOnly Property Gaussian(ByVal fDfrncSpan As Single, ByVal nSP As Integer, ByVal fCoef As Single) As Double()
        Get
            ' The cache is reused only when an array exists and fDfrncSpan, nSP and fCoef all
            ' equal the recorded values; any difference jumps to Calc.
            If mdGaussian Is Nothing = False Then
                If fDfrncSpan <> mudtParam.fDfrncSpan Then GoTo Calc
                If nSP <> mudtParam.nSP OrElse fCoef <> mudtParam.fLenCoef Then GoTo Calc

                ' A copy is returned so callers cannot alter the cached array.
                Return CType(mdGaussian.Clone(), Double())
            End If
Calc:
            clsHEF.CalcGaussian(mdGaussian, fDfrncSpan, nSP, fCoef)
            ' Recording the inputs after the calculation makes the next read compare against the
            ' values just used.
            mudtParam.fDfrncSpan = fDfrncSpan
            mudtParam.nSP = nSP
            mudtParam.fLenCoef = fCoef

            Return CType(mdGaussian.Clone(), Double())
        End Get
    End Property

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' Sized before OnNew, which walks the array up to UBound.
        ReDim mudtMvAvg(Environment.clsEnvVars.cnADChsMax - 1)
        OnNew()
    End Sub

    Protected Overrides Sub OnNew()
        On Error GoTo err_

        Dim i As Integer
        For i = 0 To UBound(mudtMvAvg)
            With mudtMvAvg(i)
                .bUsed = False
                .fAvrgSpan = 1
                .nNoOfTimes = 1
            End With
        Next
        Exit Sub

err_:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo err_

        ' Same reset as OnNew, done before the base class builds its part of the new recipe.
        Dim i As Integer
        For i = 0 To UBound(mudtMvAvg)
            With mudtMvAvg(i)
                .bUsed = False
                .fAvrgSpan = 1
                .nNoOfTimes = 1
            End With
        Next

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

        ' Skips the "=MvAvrg=" header line.
        s = tfp.ReadLine

        Dim j As Integer
        Dim i As Integer
        Dim k As Integer

        k = 0
        For i = 0 To 5
            strarr = Split(tfp.ReadLine, ",")
            For j = 0 To 63
                ' The "-1" and "0" written by WriteTo convert back to True and False.
                mudtMvAvg(k).bUsed = CBool(strarr(j + 1))
                k += 1
            Next
        Next

        k = 0
        For i = 0 To 5
            strarr = Split(tfp.ReadLine, ",")
            For j = 0 To 63
                ' Parsed with the current culture, matching how WriteTo formats the Single.
                mudtMvAvg(k).fAvrgSpan = CSng(strarr(j + 1))
                k += 1
            Next
        Next

        k = 0
        For i = 0 To 5
            strarr = Split(tfp.ReadLine, ",")
            For j = 0 To 63
                ' CShort throws if the file value lies outside the Int16 range, which sends
                ' control to err_.
                mudtMvAvg(k).nNoOfTimes = CShort(strarr(j + 1))
                k += 1
            Next
        Next

        Return bln

' Entries read before a failure keep their new values; the function then returns False.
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
        sw.WriteLine("=MvAvrg=")

        Dim k As Integer
        k = 0
        For i = 0 To 5
            SB.Clear()
            SB.Append(String.Format("Used{0},", i))
            For j = 0 To 63
                ' CInt(True) is -1, so enabled channels are written as -1.
                SB.Append(CInt(mudtMvAvg(k).bUsed))
                SB.Append(",")
                k += 1
            Next
            SB.Remove(SB.Length - 1, 1)
            sw.WriteLine(SB.ToString)
        Next

        k = 0
        For i = 0 To 5
            SB.Clear()
            SB.Append(String.Format("MvAvrg{0},", i))
            For j = 0 To 63
                SB.Append(mudtMvAvg(k).fAvrgSpan)
                SB.Append(",")
                k += 1
            Next
            ' Removes the comma after the last value; the label's comma ensures one exists.
            SB.Remove(SB.Length - 1, 1)
            sw.WriteLine(SB.ToString)
        Next

        k = 0
        For i = 0 To 5
            SB.Clear()
            SB.Append(String.Format("NoOfTimes{0},", i))
            For j = 0 To 63
                SB.Append(mudtMvAvg(k).nNoOfTimes)
                SB.Append(",")
                k += 1
            Next
            SB.Remove(SB.Length - 1, 1)
            sw.WriteLine(SB.ToString)
        Next

        Return bln

err_:
        bln = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Return bln
    End Function

#Region "ICloneable Members"

    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    Public Shadows Function Clone() As clsMvAvg
        Dim inst As clsMvAvg
        inst = CType(Me.MemberwiseClone(), clsMvAvg)

        ' Only the settings table is copied; after MemberwiseClone, mdGaussian and mfDiv still
        ' refer to the same arrays as the source, while mudtParam, a structure, is copied.
        inst.mudtMvAvg = CType(mudtMvAvg.Clone(), typMvAvg())

        Return inst
    End Function

#End Region

End Class
