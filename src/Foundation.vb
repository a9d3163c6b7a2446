Imports System.Runtime.CompilerServices

' This project's own Foundation code, under the maker's namespace name: the base of every recipe
' class, the message log and the ini file helpers, written with only the members the recipe
' classes call.
Namespace Global.Foundation

    <Serializable()> Public MustInherit Class clsMyClassBase
        Implements IDisposable

        Private ReadOnly mstrAppPath As String
        Private ReadOnly mstrLogPathAtNew As String
        Protected mMsg As New clsMyMsgBox

        ' Keeps the two paths; each class's own constructor calls OnNew after sizing its arrays.
        Protected Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
            mstrAppPath = strAppPath
            mstrLogPathAtNew = strLogPath
        End Sub

        Public ReadOnly Property AppPath() As String
            Get
                Return mstrAppPath
            End Get
        End Property

        Public ReadOnly Property AppPathWithBS() As String
            Get
                If mstrAppPath.EndsWith(IO.Path.DirectorySeparatorChar) Then Return mstrAppPath
                Return mstrAppPath & IO.Path.DirectorySeparatorChar
            End Get
        End Property

        Public ReadOnly Property LogPathAtNew() As String
            Get
                Return mstrLogPathAtNew
            End Get
        End Property

        Protected Overridable Sub OnNew()
        End Sub

        Protected Overridable Sub OnDispose()
        End Sub

        Protected Overridable Sub LoadSettings()
        End Sub

        Protected Overridable Sub SaveSettings()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            OnDispose()
        End Sub

        ' VB's MsgBox as the recipe classes and the classes nested in them call it. There is no
        ' screen to show a box on: the dated title and message go to standard error, and the
        ' caller goes on.
        Protected Shared Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As Object = Nothing) As MsgBoxResult
            Console.Error.WriteLine(String.Format("{0:yyyy/MM/dd HH:mm:ss} {1}: {2}", Now, Title, Prompt))
            Return MsgBoxResult.Ok
        End Function

        ' The message box as the classes call it unqualified; see clsUtility.MyMsgBox.
        Protected Shared Sub MyMsgBox(ByVal strLogPath As String, ByVal strMsg As String, ByVal strTitle As String, Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly)
            clsUtility.MyMsgBox(strLogPath, strMsg, strTitle, style)
        End Sub

        ' Mean of nLen values from nPos of the array whose first element is f.
        Public Shared Function CalcAverage(ByRef f As Single, ByVal nPos As Integer, ByVal nLen As Integer) As Single
            Dim dSum As Double = 0
            For i As Integer = nPos To nPos + nLen - 1
                dSum += Unsafe.Add(f, i)
            Next
            Return CSng(dSum / nLen)
        End Function

        ' Mean of nCount values from nStart, with their standard deviation (n-1) in fStdDev.
        Public Shared Function CalcAverageAndDev(ByRef f As Single, ByVal nStart As Integer, ByVal nCount As Integer, ByRef fStdDev As Single) As Single
            Dim dAvrg As Double = CalcAverage(f, nStart, nCount)
            Dim dSum As Double = 0
            For i As Integer = nStart To nStart + nCount - 1
                dSum += (Unsafe.Add(f, i) - dAvrg) ^ 2
            Next
            fStdDev = CSng(Math.Sqrt(dSum / (nCount - 1)))
            Return CSng(dAvrg)
        End Function

        ' Sets nCount values from f to fValue.
        Public Shared Sub MemorySetF32bit(ByRef f As Single, ByVal fValue As Single, ByVal nCount As Integer)
            For i As Integer = 0 To nCount - 1
                Unsafe.Add(f, i) = fValue
            Next
        End Sub

        ' Moving average, in place, nTimes passes. The window is centred: nPoints \ 2 values on each
        ' side, so an even nPoints averages nPoints + 1 values. It shrinks at the ends.
        Public Shared Sub IdoHeikinRev2(ByRef f As Single, ByVal nLen As Integer, ByVal nPoints As Short, ByVal nTimes As Integer)
            Dim fSrc(nLen - 1) As Single
            Dim nHalf As Integer = nPoints \ 2
            For nTime As Integer = 1 To nTimes
                For i As Integer = 0 To nLen - 1
                    fSrc(i) = Unsafe.Add(f, i)
                Next
                For i As Integer = 0 To nLen - 1
                    Dim nFrom As Integer = Math.Max(0, i - nHalf)
                    Dim nTo As Integer = Math.Min(nLen - 1, i + nHalf)
                    Dim dSum As Double = 0
                    For j As Integer = nFrom To nTo
                        dSum += fSrc(j)
                    Next
                    Unsafe.Add(f, i) = CSng(dSum / (nTo - nFrom + 1))
                Next
            Next
        End Sub
    End Class

    ' Parameters of the machine's devices.
    Public Class clsParamBase
        ' Settings of one AD interface controller.
        Public Structure typADParam
            Public nEncoderResolution As Integer
            Public nEncoderSelection As Integer
            Public nEncoderScaler As Integer
            Public nMeasurementWait As Integer
            Public nTriggerFreeFreq As Integer
            Public nADDataLen As Integer
        End Structure
    End Class

    ' Message box of the machine's programs; here it only logs (see clsUtility.MyMsgBox).
    <Serializable()> Public Class clsMyMsgBox
        Public Sub MyMsgBox(ByVal strLogPath As String, ByVal strMsg As String, ByVal strTitle As String, ByVal style As MsgBoxStyle)
            clsUtility.MyMsgBox(strLogPath, strMsg, strTitle, style)
        End Sub
    End Class

    Public Class clsUtility

        ' There is no screen to show a box on: the dated title and message go to the log file, and
        ' the caller goes on.
        Public Shared Sub MyMsgBox(ByVal strLogPath As String, ByVal strMsg As String, ByVal strTitle As String, Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly)
            Try
                IO.File.AppendAllText(strLogPath, String.Format("{0:yyyy/MM/dd HH:mm:ss} {1}: {2}{3}", Now, strTitle, strMsg, vbCrLf))
            Catch ex As Exception
            End Try
        End Sub

        ' Value of strKey in [strSection] of an ini file, or strDefault.
        Public Shared Function LoadINIstr(ByVal strFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
            If Not IO.File.Exists(strFile) Then Return strDefault
            Dim bIn As Boolean = False
            For Each strLine As String In IO.File.ReadAllLines(strFile)
                strLine = strLine.Trim()
                If strLine.StartsWith("[") Then
                    bIn = String.Equals(strLine.Trim("["c, "]"c), strSection, StringComparison.OrdinalIgnoreCase)
                ElseIf bIn AndAlso strLine.Contains("=") Then
                    Dim n As Integer = strLine.IndexOf("="c)
                    If String.Equals(strLine.Substring(0, n).Trim(), strKey, StringComparison.OrdinalIgnoreCase) Then
                        Return strLine.Substring(n + 1).Trim()
                    End If
                End If
            Next
            Return strDefault
        End Function

        ' Replaces [strSection] of an ini file by the "key=value" pairs of strData, each ended by
        ' a null char; the other sections stay.
        Public Shared Sub SaveINISection(ByVal strFile As String, ByVal strSection As String, ByVal strData As String)
            Dim lines As New List(Of String)
            Dim bIn As Boolean = False
            If IO.File.Exists(strFile) Then
                For Each strLine As String In IO.File.ReadAllLines(strFile)
                    If strLine.Trim().StartsWith("[") Then
                        bIn = String.Equals(strLine.Trim().Trim("["c, "]"c), strSection, StringComparison.OrdinalIgnoreCase)
                    End If
                    If Not bIn Then lines.Add(strLine)
                Next
            End If
            lines.Add("[" & strSection & "]")
            For Each strPair As String In strData.Split(New Char() {ChrW(0)}, StringSplitOptions.RemoveEmptyEntries)
                lines.Add(strPair)
            Next
            IO.File.WriteAllLines(strFile, lines)
        End Sub
    End Class

End Namespace
