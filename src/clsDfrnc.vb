' Holds the differentiation settings for a recipe: for each AD channel, a used flag, a count of
' active stages, and three span/degree pairs. The constructor sizes one entry per channel, and
' OnNew then creates each entry's three-slot arrays; that order must hold before any indexed
' access. The indexed properties read and write the entries, return fixed fallbacks while mbValid
' is False, and set mbModified on change. ReadFrom and WriteTo move the same data to and from a
' text section placed after the base class's data, and Clone builds a copy with its own arrays.
Imports Foundation.clsUtility

<Serializable()> _
Public Class clsDfrnc
    Inherits clsRecipeBase
    Implements ICloneable

    ''' <summary>
    ''' Numbered from 1, so a default-initialized enuDegree value of 0 matches none of the named
    ''' members.
    ''' </summary>
    Public Enum enuDegree
        First = 1
        Second
        Third
    End Enum

    ''' <summary>
    ''' 定数
    ''' </summary>
    ''' <remarks></remarks>
    Private Const cOldDefaultNoOfMCIC As Integer = 3

    ''' <summary>
    ''' 構造体
    ''' </summary>
    ''' <remarks></remarks>
    Private Structure typDfrnc
        Friend bUsed As Boolean

        ''' <summary>
        ''' 隣接する何点間の差を取るか．ADCh uG，RT uS
        ''' </summary>
        ''' <remarks></remarks>
        Friend fSpan() As Single

        ''' <summary>
        ''' Number of span/degree slots in effect; MaxSpan and MinSpan look only at the first
        ''' nNoOfTimes slots.
        ''' </summary>
        Friend nNoOfTimes As Short

        ''' <summary>
        ''' Runs parallel to fSpan: slot i holds the degree that pairs with span i, and ReadFrom and
        ''' WriteTo keep each pair together on one line.
        ''' </summary>
        Friend enmDegree() As enuDegree

        ''' <summary>
        ''' 配列値初期化
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Initialize()
            ' Both arrays get cOldDefaultNoOfMCIC (3) slots, indices 0 to 2, which is the range
            ' the rest of the class indexes; until this runs, the arrays are Nothing.
            ReDim fSpan(cOldDefaultNoOfMCIC - 1)
            ReDim enmDegree(cOldDefaultNoOfMCIC - 1)
        End Sub

    End Structure

    Public Structure typiDfrnc
        Public bUsed As Boolean
        Public fSpan() As Single
        Public nNoOfTimes As Short
        Public enmDegree() As enuDegree
    End Structure

    ''' <summary>
    ''' 変数
    ''' </summary>
    ''' <remarks></remarks>
    Private mudtDfrnc() As typDfrnc

    ''' <summary>
    ''' Property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Property Used(ByVal nADCh As Integer) As Boolean
        Get
            ' Returns False without touching the array while mbValid is False.
            Used = False
            If mbValid = False Then Exit Property

            Used = mudtDfrnc(nADCh).bUsed
        End Get
        Set(ByVal Value As Boolean)
            ' The setter is ignored while mbValid is False; otherwise the change marks the recipe
            ' as modified.
            If mbValid = False Then Exit Property

            mudtDfrnc(nADCh).bUsed = Value

            mbModified = True
        End Set
    End Property

    Property Span(ByVal nADCh As Integer, ByVal nIdx As Integer) As Single
        Get
            ' The fallback of 100 matches the span that OnNew writes into every slot.
            Span = 100.0F
            If mbValid = False Then Exit Property

            ' nIdx must be 0 to 2, because the inner array has three slots.
            Span = mudtDfrnc(nADCh).fSpan(nIdx)
        End Get
        Set(ByVal Value As Single)
            If mbValid = False Then Exit Property

            mudtDfrnc(nADCh).fSpan(nIdx) = Value

            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' 現在の差間隔の最大値を得る
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property MaxSpan(ByVal nADCh As Integer) As Single
        Get
            ' Scans only the active slots 0 to nNoOfTimes - 1 and does not check mbValid. For
            ' example, spans 100, 50 and 200 with nNoOfTimes 2 give 100. With nNoOfTimes 0 the
            ' loop does not run and 0 is returned.
            MaxSpan = 0.0F
            Dim nI As Integer

            With mudtDfrnc(nADCh)
                For nI = 0 To .nNoOfTimes - 1
                    If MaxSpan < .fSpan(nI) Then MaxSpan = .fSpan(nI)
                Next
            End With
        End Get
    End Property

    ReadOnly Property MinSpan(ByVal nADCh As Integer) As Single
        Get
            ' Starts from 1000000 so that any real span replaces it. Spans 100, 50 and 200 with
            ' nNoOfTimes 2 give 50; with nNoOfTimes 0 the starting 1000000 comes back unchanged.
            MinSpan = 1000000.0F
            Dim nI As Integer

            With mudtDfrnc(nADCh)
                For nI = 0 To .nNoOfTimes - 1
                    If .fSpan(nI) < MinSpan Then MinSpan = .fSpan(nI)
                Next
            End With
        End Get
    End Property

    Property NoOfTimes(ByVal nADCh As Integer) As Short
        Get
            ' The fallback of 1 while mbValid is False is the same value OnNew assigns.
            NoOfTimes = 1
            If mbValid = False Then Exit Property

            NoOfTimes = mudtDfrnc(nADCh).nNoOfTimes
        End Get
        Set(ByVal Value As Short)
            If mbValid = False Then Exit Property

            ' Callers must keep this within 0 to 3, because MaxSpan and MinSpan index up to
            ' nNoOfTimes - 1 in a three-slot array.
            mudtDfrnc(nADCh).nNoOfTimes = Value

            mbModified = True
        End Set
    End Property

    Property Degree(ByVal nADCh As Integer, ByVal nIdx As Integer) As enuDegree
        Get
            ' The fallback of Second while mbValid is False matches the degree OnNew assigns.
            Degree = enuDegree.Second
            If mbValid = False Then Exit Property

            Degree = mudtDfrnc(nADCh).enmDegree(nIdx)
        End Get
        Set(ByVal Value As enuDegree)
            If mbValid = False Then Exit Property

            mudtDfrnc(nADCh).enmDegree(nIdx) = Value

            mbModified = True
        End Set
    End Property

    ReadOnly Property MaxNoOfTimes() As Short
        Get
            Dim nI As Integer

            ' Largest nNoOfTimes over every channel, not gated by mbValid; the result stays 0 if
            ' no channel has a positive count.
            MaxNoOfTimes = 0

            For nI = 0 To UBound(mudtDfrnc)
                If MaxNoOfTimes < mudtDfrnc(nI).nNoOfTimes Then MaxNoOfTimes = mudtDfrnc(nI).nNoOfTimes
            Next

        End Get
    End Property

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        ' One entry per AD channel, indices 0 to cnADChsMax - 1; the inner arrays of the entries
        ' stay Nothing until OnNew runs next.
        ReDim mudtDfrnc(Environment.clsEnvVars.cnADChsMax - 1)
        Call OnNew()
    End Sub

    ''' <summary>
    ''' Recipe初期値設定
    ''' </summary>
    ''' <remarks>クラス作成時，新規作成時に行うこと．</remarks>
    Protected Overrides Sub OnNew()
        On Error GoTo ErrorHandler

        Dim nADCh As Integer
        Dim nI As Integer

        For nADCh = 0 To UBound(mudtDfrnc)
            With mudtDfrnc(nADCh)
                ' Initialize must come before the slot loop because it creates the fSpan and
                ' enmDegree arrays that the loop writes into.
                Call .Initialize()

                .bUsed = True
                .nNoOfTimes = 1
                For nI = 0 To 2
                    .fSpan(nI) = 100.0F
                    .enmDegree(nI) = enuDegree.Second
                Next
            End With
        Next nADCh

        Exit Sub

' Any runtime error in the loop ends up here and is reported through MyMsgBox instead of reaching
' the caller.
ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)
    End Sub

    ''' <summary>
    ''' 新規Recipe作成
    ''' </summary>
    ''' <param name="strWorkName"></param>
    ''' <param name="nCells"></param>
    ''' <param name="nRows"></param>
    ''' <param name="nSensors"></param>
    ''' <param name="nLines"></param>
    ''' <param name="nCrossLines"></param>
    ''' <param name="dPitch"></param>
    ''' <param name="dCrossPitch"></param>
    ''' <remarks></remarks>
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, _
                                       ByVal nCells As Short, _
                                       ByVal nRows As Short, _
                                       ByVal nSensors As Short, _
                                       ByVal nLines As Integer, _
                                       ByVal nCrossLines As Integer, _
                                       ByVal dPitch As Double, _
                                       ByVal dCrossPitch As Double)
        On Error GoTo ErrorHandler

        Dim nADCh As Integer
        Dim nI As Integer

        ' Resets the same defaults as OnNew but without calling Initialize, so it relies on the
        ' inner arrays OnNew already created.
        For nADCh = 0 To UBound(mudtDfrnc)
            With mudtDfrnc(nADCh)
                .bUsed = True
                .nNoOfTimes = 1
                For nI = 0 To 2
                    .fSpan(nI) = 100.0F
                    .enmDegree(nI) = enuDegree.Second
                Next
            End With
        Next nADCh

        ' The channel data is reset before the base class builds its own part of the new recipe.
        Call MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)

        Exit Sub

ErrorHandler:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)
    End Sub

    ''' <summary>
    ''' マシンのバージョンに応じてデータを作成する．
    ''' </summary>
    ''' <param name="tfp">入力ストリーム</param>
    ''' <param name="nVersion">データのバージョン</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, _
                                        ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrorHandler

        Dim nI As Integer
        Dim nADC As Integer
        Dim strItem() As String
        Dim nJ As Integer

        ' The base class reads its own section first and leaves the reader at this class's
        ' section; its result is the return value unless an error below sets False.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        ' Skips the section header line, which WriteTo writes as =Differentiation=.
        tfp.ReadLine()
        nADC = 0
        ' Six lines of 64 values fill channels 0 to 383 in order. Item 0 of each line is its
        ' label, so the values start at index 1; for example, item 5 of the third line goes to
        ' channel 2*64 + 4 = 132.
        For nI = 0 To 5
            strItem = Split(tfp.ReadLine, ",")
            For nJ = 0 To 63
                ' The text converts implicitly, and the True/False text that WriteTo produces for
                ' a Boolean reads straight back.
                mudtDfrnc(nADC).bUsed = strItem(nJ + 1)
                nADC = nADC + 1
            Next nJ
        Next nI
        ' The counter restarts so that the NoOfTimes lines map to the same channel order as the
        ' Used lines.
        nADC = 0
        For nI = 0 To 5
            strItem = Split(tfp.ReadLine, ",")
            For nJ = 0 To 63
                mudtDfrnc(nADC).nNoOfTimes = strItem(nJ + 1)
                nADC = nADC + 1
            Next nJ
        Next nI
        nADC = 0
        ' One line per channel here, 384 lines in all, each holding a label followed by the span
        ' and degree pairs for slots 0, 1 and 2.
        For nI = 0 To 5
            For nJ = 0 To 63
                strItem = Split(tfp.ReadLine, ",")
                With mudtDfrnc(nADC)
                    .fSpan(0) = strItem(1)
                    .enmDegree(0) = strItem(2)
                    .fSpan(1) = strItem(3)
                    .enmDegree(1) = strItem(4)
                    .fSpan(2) = strItem(5)
                    .enmDegree(2) = strItem(6)
                End With
                nADC = nADC + 1
            Next
        Next

        Exit Function

' Any conversion or index error stops the rest of the read, returns False and is reported;
' channels already read keep their new values.
ErrorHandler:
        ReadFrom = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)
    End Function

    ''' <summary>
    ''' Recipeファイルへの書き込み
    ''' </summary>
    ''' <param name="sw">出力ストリーム</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ErrorHandler

        Dim nI As Integer
        Dim nADC As Integer
        Dim nJ As Integer
        Dim sb As New System.Text.StringBuilder

        ' The base data is written first, so ReadFrom, which reads the base section before this
        ' one, finds the same order.
        WriteTo = MyBase.WriteTo(sw)

        sw.WriteLine("=Differentiation=")

        nADC = 0
        For nI = 0 To 5
            sb.Clear()
            ' Each line starts with a label such as Used0 followed by 64 values; the trailing
            ' comma is removed afterwards, so the line ends with its last value.
            sb.Append(String.Format("Used{0},", nI))
            For nJ = 0 To 63
                sb.Append(mudtDfrnc(nADC).bUsed)
                sb.Append(",")
                nADC = nADC + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next
        nADC = 0
        For nI = 0 To 5
            sb.Clear()
            sb.Append(String.Format("NoOfTimes{0},", nI))
            For nJ = 0 To 63
                sb.Append(mudtDfrnc(nADC).nNoOfTimes)
                sb.Append(",")
                nADC = nADC + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString)
        Next
        nADC = 0
        For nI = 0 To 5
            For nJ = 0 To 63
                sb.Clear()
                ' The label carries the channel number (SpnDgr0 to SpnDgr383), while ReadFrom
                ' ignores labels and relies only on line order.
                sb.Append(String.Format("SpnDgr{0},", nADC))
                With mudtDfrnc(nADC)
                    sb.Append(.fSpan(0))
                    sb.Append(",")
                    sb.Append(.enmDegree(0))
                    sb.Append(",")
                    sb.Append(.fSpan(1))
                    sb.Append(",")
                    sb.Append(.enmDegree(1))
                    sb.Append(",")
                    sb.Append(.fSpan(2))
                    sb.Append(",")
                    sb.Append(.enmDegree(2))
                    sb.Append(",")
                End With
                sb.Remove(sb.Length - 1, 1)
                sw.WriteLine(sb.ToString)
                nADC = nADC + 1
            Next
        Next

        Exit Function

ErrorHandler:
        WriteTo = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title)
    End Function

    ''' <summary>
    ''' ICloneable entry point that delegates to the typed Clone.
    ''' </summary>
    Private Function _Clone() As Object Implements System.ICloneable.Clone
        _Clone = Clone()
    End Function

    Public Overloads Function Clone() As clsDfrnc
        ' MemberwiseClone copies only the array reference. The array must therefore be copied too,
        ' and because each structure holds array references, so must each fSpan and enmDegree
        ' array; otherwise edits to the clone would change this instance.
        Clone = Me.MemberwiseClone
        With Clone
            .mudtDfrnc = mudtDfrnc.Clone
            Dim nI As Integer

            For nI = 0 To UBound(mudtDfrnc)
                With .mudtDfrnc(nI)
                    .fSpan = mudtDfrnc(nI).fSpan.Clone
                    .enmDegree = mudtDfrnc(nI).enmDegree.Clone
                End With
            Next nI
        End With
    End Function

End Class
