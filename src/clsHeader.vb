' Holds the recipe header: a work name, a work remark and an initial recipe name, all strings that
' read back as empty while the object is not valid. MakeNewRecipe clears them and keeps the given
' work name. ReadFrom and WriteTo extend the base class's stream with a heading line and one comma
' line, after the base part. Quote and SplitFields are a matched pair, so commas and quotes inside
' the text survive a write followed by a read.
Imports Foundation.clsUtility

<Serializable> _
Public Class clsHeader
    Inherits clsRecipeBase
    Implements ICloneable

    <Serializable()> Private Structure typHeader
        Dim strWorkName As String
        Dim strWorkRemark As String
        Dim strIniRcpName As String
    End Structure
    ''' <summary>
    ''' The structure holds only strings, which are immutable, so the memberwise copy in Clone gives
    ''' the copy values that change independently.
    ''' </summary>
    Private mudtHeader As typHeader

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    Public Property WorkName() As String
        Get
            Dim strData As String = ""
            ' While the object is not valid, each getter returns an empty string and each setter
            ' ignores the value.
            If mbValid = False Then Return strData
            strData = mudtHeader.strWorkName
            Return strData
        End Get
        Set(ByVal value As String)
            If mbValid = False Then Exit Property
            mudtHeader.strWorkName = value
            mbModified = True
        End Set
    End Property

    Public Property WorkRemark() As String
        Get
            Dim strData As String = ""
            If mbValid = False Then Return strData
            strData = mudtHeader.strWorkRemark
            Return strData
        End Get
        Set(ByVal value As String)
            If mbValid = False Then Exit Property
            mudtHeader.strWorkRemark = value
            mbModified = True
        End Set
    End Property

    'ver1.10追加
    Public Property IniRcpName() As String
        Get
            Dim strData As String = ""
            If mbValid = False Then Return strData
            strData = mudtHeader.strIniRcpName
            Return strData
        End Get
        Set(ByVal value As String)
            If mbValid = False Then Exit Property
            mudtHeader.strIniRcpName = value
            mbModified = True
        End Set
    End Property

    Protected Overrides Sub OnNew()
        On Error GoTo HandleErr
        mudtHeader.strWorkName = ""
        mudtHeader.strWorkRemark = ""
        mudtHeader.strIniRcpName = ""

        Exit Sub

HandleErr:
        Const csFUNC_NAME As String = ".OnNew"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Sub

    ' A new recipe keeps the work name it is given.
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, _
                                       ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        ' Clearing first drops any remark and initial recipe name left from before. This method
        ' has no error handler, so an error in the base call reaches the caller directly.
        OnNew()
        mudtHeader.strWorkName = strWorkName
        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
    End Sub

    Friend Overrides Function ReadFrom(ByRef tfp As IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo HandleErr

        Dim bRet As Boolean
        Dim sLines As String()

        ' The base section is read first, and the heading line after it is skipped without
        ' checking its text.
        bRet = MyBase.ReadFrom(tfp, nVersion)

        '見出し↓
        tfp.ReadLine()

        ' Fields are separated by commas; WriteTo quotes a field that holds a comma or a quote.
        sLines = SplitFields(tfp.ReadLine)

        ' Fields 0 and 1 are expected in every version. A line with fewer fields raises an index
        ' error, and HandleErr then returns False.
        mudtHeader.strWorkName = sLines(0)
        mudtHeader.strWorkRemark = sLines(1)
        ' Only streams from version 1010 carry the third field. Older ones set IniRcpName to empty
        ' rather than keeping its previous value.
        If 1010 <= nVersion Then
            'ver1.10追加
            mudtHeader.strIniRcpName = sLines(2)
        Else
            mudtHeader.strIniRcpName = ""
        End If

        Return bRet

HandleErr:
        ReadFrom = False
        Const csFUNC_NAME As String = ".ReadFrom"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & csFUNC_NAME & _
                                     "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Friend Overrides Function WriteTo(ByRef sw As IO.StreamWriter) As Boolean
        On Error GoTo HandleErr

        Dim bRet As Boolean

        bRet = MyBase.WriteTo(sw)

        sw.WriteLine("*Header****************************************")

        ' Each field goes through Quote, so a remark such as a,b is written as "a,b" and stays one
        ' field; a field that is Nothing comes out empty.
        sw.WriteLine("{0},{1},{2}", Quote(mudtHeader.strWorkName), _
                                    Quote(mudtHeader.strWorkRemark), _
                                    Quote(mudtHeader.strIniRcpName))

        Return bRet

HandleErr:
        WriteTo = False
        Const csFUNC_NAME As String = ".WriteTo"
        MyMsgBox(LogPathAtNew, Me.GetType.ToString _
                                     & csFUNC_NAME & "[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    ' A field that holds a comma or a quote goes in quotes, its quotes doubled; others stay as
    ' they are. SplitFields reads them back.
    Friend Shared Function Quote(ByVal strField As String) As String
        ' Text without a comma or a quote is returned unchanged. For example, say "hi" becomes
        ' "say ""hi""" with the outer quotes added and the inner quotes doubled.
        If InStr(strField, ",") = 0 AndAlso InStr(strField, """") = 0 Then Return strField
        Return """" & Replace(strField, """", """""") & """"
    End Function

    ' Splits a comma line whose fields Quote wrote.
    Friend Shared Function SplitFields(ByVal strLine As String) As String()
        ' TextFieldParser undoes the quoting and doubling, and only the first record of the line
        ' is parsed.
        Using oParser As New FileIO.TextFieldParser(New IO.StringReader(strLine))
            oParser.SetDelimiters(",")
            oParser.HasFieldsEnclosedInQuotes = True
            ' Spaces at the ends of a field are kept, so a remark with leading or trailing spaces
            ' reads back exactly as written.
            oParser.TrimWhiteSpace = False
            Return oParser.ReadFields()
        End Using
    End Function

    'コピー
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public Shadows Function Clone() As clsHeader
        Dim obj As clsHeader = CType(Me.MemberwiseClone, clsHeader)
        Return obj
    End Function
End Class
