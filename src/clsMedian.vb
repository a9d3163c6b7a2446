' Holds, for each analog channel, whether a median stage is enabled and its count, and moves these
' between memory and a recipe text section. The constructor sizes the table and OnNew sets every
' entry to disabled with a count of one. The indexed properties read or write one channel, return
' defaults while mbValid is False and set mbModified on each change. WriteTo and ReadFrom must
' agree on one layout: a header line, then six Used lines and six Median lines, each a label
' followed by 64 values, covering table entries 0 to 383 in order.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports Foundation.clsUtility

<Serializable()> Public Class clsMedian
    Inherits clsRecipeBase
    Implements System.ICloneable

#Region "Type definitions"

    Private Structure typMedianDB
        Dim bUsed As Boolean
        Dim nNoOfMedian As Int16
    End Structure

#End Region

    Dim mudtNoOfMedian() As typMedianDB

    ''' <summary>
    ''' Default property, so instance(3) reads channel 3's flag; the index is not range-checked
    ''' here, and with no error handler in the property an out-of-range index raises an exception to
    ''' the caller.
    ''' </summary>
    Default Public Property Used(ByVal nADCh As Integer) As Boolean
        Get
            Used = False
            If mbValid = False Then Exit Property

            Used = mudtNoOfMedian(nADCh).bUsed
        End Get
        Set(ByVal Value As Boolean)
            If mbValid = False Then Exit Property

            mudtNoOfMedian(nADCh).bUsed = Value
            mbModified = True
        End Set
    End Property

    Public Property NoOfMedian(ByVal nADCh As Integer) As Integer
        Get
            ' While mbValid is False the getter returns 1, the same count OnNew assigns.
            NoOfMedian = 1
            If mbValid = False Then Exit Property

            NoOfMedian = mudtNoOfMedian(nADCh).nNoOfMedian
        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property

            ' The count is stored as Int16, so CShort throws an OverflowException for values
            ' outside -32768 to 32767, which reaches the caller.
            mudtNoOfMedian(nADCh).nNoOfMedian = CShort(Value)
            mbModified = True
        End Set
    End Property

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' The table must exist before OnNew runs, because OnNew walks it up to UBound.
        ReDim mudtNoOfMedian(Environment.clsEnvVars.cnADChsMax - 1)
        OnNew()
    End Sub

    Protected Overrides Sub OnNew()
        On Error GoTo err_

        Dim i As Integer
        For i = 0 To UBound(mudtNoOfMedian)
            With mudtNoOfMedian(i)
                .bUsed = False
                .nNoOfMedian = 1
            End With
        Next
        Exit Sub

err_:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    Friend Overrides Function ReadFrom(ByRef tfp As StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo err_

        Dim bln As Boolean
        bln = MyBase.ReadFrom(tfp, nVersion)

        Dim s As String
        Dim strarr() As String

        ' Skips the section header line that WriteTo emits ahead of the data.
        s = tfp.ReadLine

        Dim j As Integer
        Dim i As Integer
        Dim k As Integer

        k = 0
        ' k runs on across all six lines, so line i holds entries 64*i to 64*i+63; element 0 of
        ' each split is the label, such as Used2, hence j + 1.
        For i = 0 To 5
            strarr = Split(tfp.ReadLine, ",")
            For j = 0 To 63
                ' WriteTo stores True as -1, and CBool turns "-1" back into True and "0" into
                ' False.
                mudtNoOfMedian(k).bUsed = CBool(strarr(j + 1))
                k += 1
            Next
        Next

        k = 0
        For i = 0 To 5
            strarr = Split(tfp.ReadLine, ",")
            For j = 0 To 63
                mudtNoOfMedian(k).nNoOfMedian = CShort(strarr(j + 1))
                k += 1
            Next
        Next


        Return bln

' Any failure, such as a short line or a bad number, lands here; entries already read keep their
' new values and the function returns False.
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
        sw.WriteLine("=Median=")

        Dim k As Integer
        k = 0
        For i = 0 To 5
            SB.Clear()
            ' Produces lines such as Used0,0,-1,0,... with 64 values, since CInt(True) is -1.
            SB.Append(String.Format("Used{0},", i))
            For j = 0 To 63
                SB.Append(CInt(mudtNoOfMedian(k).bUsed))
                SB.Append(",")
                k += 1
            Next
            ' Drops the comma after the last value; the label's own comma guarantees there is one
            ' to remove.
            SB.Remove(SB.Length - 1, 1)
            sw.WriteLine(SB.ToString)
        Next

        k = 0
        For i = 0 To 5
            SB.Clear()
            SB.Append(String.Format("Median{0},", i))
            For j = 0 To 63
                SB.Append(mudtNoOfMedian(k).nNoOfMedian)
                SB.Append(",")
                k += 1
            Next
            SB.Remove(SB.Length - 1, 1)
            sw.WriteLine(SB.ToString())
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

    Public Shadows Function Clone() As clsMedian
        Dim inst As clsMedian
        inst = CType(Me.MemberwiseClone(), clsMedian)

        ' MemberwiseClone shares the array, so it is copied here; the entries hold only value
        ' fields, so the copy's settings are independent of the source.
        inst.mudtNoOfMedian = CType(mudtNoOfMedian.Clone(), typMedianDB())

        Return inst
    End Function

#End Region

End Class
