' Holds one span value per channel and an on/off flag as a recipe section. Spans start at 1 and
' the flag starts off. WriteTo emits the spans after the base section as six lines of 64 values,
' followed by a flag line. ReadFrom reads them back in the same order into indices 0 through 383.
' While the inherited mbValid flag is False, both accessors return defaults and ignore writes;
' accepted writes set mbModified.
Option Strict On

Imports System.IO
Imports System.Text
Imports Foundation

Public Class clsELFDfrnc : Inherits clsRecipeBase : Implements ICloneable

    Private Structure typDB
        Friend nSpan As Int16
    End Structure

    Private mudtDB() As typDB
    Private mbUsed As Boolean

    Public Property Used() As Boolean
        Get
            Dim bWk As Boolean = False
            If (mbValid = False) Then
            Else
                bWk = mbUsed
            End If
            Return bWk
        End Get
        Set(ByVal bValue As Boolean)
            If (mbValid = False) Then Exit Property

            mbUsed = bValue
            mbModified = True
        End Set
    End Property
    ''' <summary>
    ''' nADCh indexes the span array directly. With mbValid False the getter returns 1, which
    ''' matches the OnNew default.
    ''' </summary>
    Public Property DfrncSpan(ByVal nADCh As Integer) As Int16
        Get
            Dim nSpan As Int16 = 1S
            If (mbValid = False) Then
            Else
                nSpan = mudtDB(nADCh).nSpan
            End If
            Return nSpan
        End Get
        Set(ByVal nSpan As Int16)
            If (mbValid = False) Then Exit Property

            mudtDB(nADCh).nSpan = nSpan
            mbModified = True
        End Set
    End Property

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' The array must exist before OnNew runs, because OnNew fills every element.
        ReDim mudtDB(Environment.clsEnvVars.cnADChsMax - 1)
        OnNew()
    End Sub

    Protected Overrides Sub OnNew()
        On Error GoTo L0
        For nADCh As Integer = 0 To UBound(mudtDB, 1)
            mudtDB(nADCh).nSpan = 1S
        Next nADCh
        mbUsed = False
        Exit Sub
L0:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo L0
        Dim strItem() As String

        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        tfp.ReadLine() '=ELFDfrnc=

        Dim nWk As Integer = 0
        ' The 6 lines of 64 spans in the order WriteTo writes them; field 0 is the line label.
        For nCtr As Integer = 0 To 5
            strItem = Split(tfp.ReadLine(), ",")
            For nCtr1 As Integer = 0 To 63 Step 1
                mudtDB(nWk).nSpan = CShort(strItem(nCtr1 + 1))
                nWk += 1
            Next nCtr1
        Next nCtr

        ' Field 1 of the "ELFDfrnc,flag" line. CBool accepts the -1 or 0 that WriteTo produces.
        strItem = Split(tfp.ReadLine(), ",")
        mbUsed = CBool(strItem(1))

        Exit Function
L0:
        ReadFrom = False

        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo L0
        Dim oRcpLine As StringBuilder = New StringBuilder()

        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=ELFDfrnc=")

        Dim nWk As Integer = 0
        ' Each line starts with the label SpanN and then carries 64 consecutive entries. For
        ' example, Span2 holds entries 128 through 191.
        For nCtr As Integer = 0 To 5
            Dim nCtr1 As Integer
            oRcpLine.Clear()
            oRcpLine.Append(String.Format("Span{0},", nCtr))
            For nCtr1 = 0 To 63 Step 1
                oRcpLine.Append(CInt(mudtDB(nWk).nSpan))
                oRcpLine.Append(",")
                nWk += 1
            Next nCtr1
            ' Drops the comma after the last value, leaving the label plus 64 fields.
            oRcpLine.Remove(oRcpLine.Length - 1, 1)
            sw.WriteLine(oRcpLine.ToString())
        Next nCtr

        oRcpLine.Clear()
        oRcpLine.Append(String.Format("ELFDfrnc,{0}", CInt(mbUsed)))
        sw.WriteLine(oRcpLine.ToString())

        Exit Function
L0:
        WriteTo = False

        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function
    Public Function Clone() As clsELFDfrnc
        Dim oClone As clsELFDfrnc = CType(Me.MemberwiseClone(), clsELFDfrnc)
        ' typDB is a structure, so cloning the array copies the span values themselves and edits
        ' on the clone leave the original unchanged.
        oClone.mudtDB = CType(Me.mudtDB.Clone(), typDB())
        Return oClone
    End Function
End Class
