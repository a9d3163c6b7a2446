' Stores three sets of inspection recipe settings, each class keeping its values in a private
' structure on top of clsRecipeBase. Guarded properties return fixed defaults and ignore writes
' while the inherited mbValid is False, and they set mbModified on each accepted change. WriteTo
' lets the base write first, then appends a header line and one comma-separated value line.
' ReadFrom must consume the same stream in the same order, discarding the header and splitting the
' value line by position. Clone returns a memberwise copy, so each class's settings structure is
' duplicated by value.
Imports Foundation


#Region "Structure"
#End Region

#Region "Class"
''' <summary>
''' Settings for a statistically computed threshold: a sigma factor, a line range, a minimum
''' threshold, a magnification and a minimum rate kept in percent.
''' </summary>
<Serializable()> _
Public Class clsCalcThSts
    Inherits clsRecipeBase
    Implements ICloneable

#Region "Type"
    Private Const cLineRange As Integer = 10
    Private Const cMagnification As Single = 1.0
    ' MinRateOfMinTh in percent.
    Private Const cMinRateOfMinTh As Single = 30

    ''' <summary>
    ''' Holds every value this class persists. Initialize gives the defaults that both a new object
    ''' and ReadFrom start from, so a stream that omits fields still leaves known values.
    ''' </summary>
    <Serializable()> Private Structure typCalcTh
        Dim fSigma As Single
        Dim nLineRange As Integer
        Dim fMinThresh As Single
        Dim fMagnification As Single
        Dim fMinRateOfMinTh As Single
        Friend Sub Initialize()
            fSigma = 5.0
            nLineRange = cLineRange
            fMinThresh = 3.0
            fMagnification = cMagnification
            fMinRateOfMinTh = cMinRateOfMinTh
        End Sub
    End Structure
#End Region

#Region "Member Varibale"
    ''' <summary>
    ''' This is a value-type field, so MemberwiseClone in Clone gives the copy its own settings.
    ''' </summary>
    Private mudtCalcTh As typCalcTh
#End Region

    ''' <summary>
    ''' OnNew runs after the base constructor and fills mudtCalcTh with the Initialize defaults.
    ''' </summary>
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

#Region "Public Method"
    Public Property Sigma As Single
        Get
            ' The fallback 5.0 matches the Initialize default, so an invalid object reports the
            ' same sigma as a freshly initialized one.
            Dim fReturn As Single = 5.0
            If mbValid = False Then Return fReturn
            fReturn = mudtCalcTh.fSigma
            Return fReturn
        End Get
        Set(ByVal value As Single)
            ' A write made while invalid is dropped without touching mbModified, so it never marks
            ' the object as changed.
            If mbValid = False Then Return
            mudtCalcTh.fSigma = value
            mbModified = True
        End Set
    End Property

    Public Property LineRange As Integer
        Get
            Dim nReturn As Integer = cLineRange
            If mbValid = False Then Return nReturn
            nReturn = mudtCalcTh.nLineRange
            Return nReturn
        End Get
        Set(ByVal value As Integer)
            If mbValid = False Then Return
            mudtCalcTh.nLineRange = value
            mbModified = True
        End Set
    End Property

    Public Property MinThresh As Single
        Get
            Dim fReturn As Single = 3.0
            If mbValid = False Then Return fReturn
            fReturn = mudtCalcTh.fMinThresh
            Return fReturn
        End Get
        Set(ByVal value As Single)
            If mbValid = False Then Return
            mudtCalcTh.fMinThresh = value
            mbModified = True
        End Set
    End Property

    Public Property Magnification As Single
        Get
            Dim fReturn As Single = cMagnification
            If mbValid = False Then Return fReturn
            fReturn = mudtCalcTh.fMagnification
            Return fReturn
        End Get
        Set(ByVal value As Single)
            If mbValid = False Then Return
            mudtCalcTh.fMagnification = value
            mbModified = True
        End Set
    End Property

    ''' <summary>Getter/Setterは１００倍の値で応答する。２０の時はMinRateOfMinThの値は0.2</summary>
    Public Property MinPercentOfMinTh As Single
        Get
            ' The value is kept in percent; the fallback is cMinRateOfMinTh, which is 30.
            Dim fPercent As Single = cMinRateOfMinTh
            If mbValid = False Then Return fPercent
            fPercent = mudtCalcTh.fMinRateOfMinTh
            Return fPercent
        End Get
        Set(ByVal value As Single)
            If mbValid = False Then Return
            mudtCalcTh.fMinRateOfMinTh = value
            mbModified = True
        End Set
    End Property

    ''' <summary>戻り値/代入値を100倍にした値がMinPercentOfMinThプロパティ</summary>
    Public ReadOnly Property MinRateOfMinTh As Single
        Get
            ' 0.3 is cMinRateOfMinTh divided by 100, which keeps the invalid-state answer in line
            ' with the percent property's fallback of 30.
            Dim fRate As Single = 0.3
            If mbValid = False Then Return fRate
            ' Converts the stored percent to a fraction, so the default 30 becomes 0.3.
            fRate = CSng(mudtCalcTh.fMinRateOfMinTh / 100.0)
            Return fRate
        End Get
    End Property
#End Region

#Region "Event"
    Protected Overrides Sub OnNew()
        ' Any runtime error jumps to ED, which shows the error number and description in a message
        ' box instead of throwing.
        On Error GoTo ED

        mudtCalcTh.Initialize()

        Return
ED:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
#End Region

#Region "Internal Method"
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ED

        ' The base reads its own part of the stream first and leaves tfp at this class's header
        ' line. Its result is what this method returns unless a later step fails.
        Dim bRet As Boolean = MyBase.ReadFrom(tfp, nVersion)
        ' Resets to defaults before reading, so for versions below 1003 nothing more is read and
        ' every setting keeps its default.
        mudtCalcTh.Initialize()

        If 1003 <= nVersion Then
            Dim sBuf() As String
            ' Discards the header line that WriteTo writes before the values.
            tfp.ReadLine()
            ' Values are taken by position. A line with too few fields, or a field that CSng or
            ' CInt cannot convert, raises an error that ends in ED with a False result.
            sBuf = Split(tfp.ReadLine, ",")
            mudtCalcTh.fSigma = CSng(sBuf(0))
            mudtCalcTh.nLineRange = CInt(sBuf(1))
            mudtCalcTh.fMinThresh = CSng(sBuf(2))
            mudtCalcTh.fMagnification = CSng(sBuf(3))
            ' From version 1010 a fifth field holds the percent rate. For example, version 1005
            ' with the line "5,10,3,1" reads four values and sets the rate to 30.
            If 1010 <= nVersion Then
                mudtCalcTh.fMinRateOfMinTh = CSng(sBuf(4))
            Else
                mudtCalcTh.fMinRateOfMinTh = cMinRateOfMinTh
            End If
        End If
        Return bRet
ED:
        ' On error the base result is discarded, and False is returned after the message.
        bRet = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Return bRet
    End Function

    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ED

        ' Base content is written first, so the file layout matches the order in which ReadFrom
        ' reads it.
        Dim bRet As Boolean = MyBase.WriteTo(sw)

        sw.WriteLine("=CalcThStatistically=")
        ' Writes five fields in the order ReadFrom reads them; with the defaults the line is
        ' "5,10,3,1,30".
        sw.WriteLine("{0},{1},{2},{3},{4}", _
                     mudtCalcTh.fSigma, _
                     mudtCalcTh.nLineRange, _
                     mudtCalcTh.fMinThresh, _
                     mudtCalcTh.fMagnification, _
                     mudtCalcTh.fMinRateOfMinTh)

        Return bRet
ED:
        bRet = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Return bRet
    End Function
#End Region

#Region "ICloneable Support"
    ''' <summary>
    ''' This explicit interface member forwards to the typed Clone, so ICloneable callers get the
    ''' same copy.
    ''' </summary>
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' MemberwiseClone copies the typCalcTh structure by value, so changing the clone's
    ''' settings does not change this object.
    ''' </summary>
    Public Shadows Function Clone() As clsCalcThSts
        Dim objClone = DirectCast(Me.MemberwiseClone, clsCalcThSts)
        Return objClone
    End Function
#End Region

End Class

''' <summary>
''' Settings for a "can not judge" check: an on/off flag and a Short rate, defaulting to False and
''' 300.
''' </summary>
<Serializable()> _
Public Class clsCanNotJdg
    Inherits clsRecipeBase
    Implements ICloneable

#Region "Member Varibale"
    ''' <summary>
    ''' These fields are persisted by WriteTo and restored by ReadFrom in declaration order.
    ''' </summary>
    <Serializable()> Private Structure typDB
        Dim bUsed As Boolean
        Dim nRateOfNG As Short
    End Structure
    Private mudtDB As typDB
#End Region

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

#Region "Public Method"
    Public Property Used As Boolean
        Get
            Dim bRet As Boolean = False
            If mbValid = False Then Return bRet
            bRet = mudtDB.bUsed
            Return bRet
        End Get
        Set(ByVal value As Boolean)
            If mbValid = False Then Return
            mudtDB.bUsed = value
            mbModified = True
        End Set
    End Property

    Public Property RateOfNG As Short
        Get
            ' The fallback 300 is the same default that OnNew and MakeNewRecipe assign.
            Dim nRet As Short = 300
            If mbValid = False Then Return nRet
            nRet = mudtDB.nRateOfNG
            Return nRet
        End Get
        Set(ByVal value As Short)
            If mbValid = False Then Return
            mudtDB.nRateOfNG = value
            mbModified = True
        End Set
    End Property
#End Region

#Region "Event"
    Protected Overrides Sub OnNew()
        On Error GoTo ED
        mudtDB.bUsed = False
        mudtDB.nRateOfNG = 300
        Return
ED:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
#End Region

#Region "Overridable Method"
    ''' <summary>
    ''' Resets this class's fields to their defaults before the base builds its part of the new
    ''' recipe, so a recipe made from scratch does not carry over earlier values.
    ''' </summary>
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, _
                                       ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo ED
        mudtDB.bUsed = False
        mudtDB.nRateOfNG = 300
        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        Return
ED:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
#End Region

#Region "Internal Method"
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ED


        ' The base consumes its section first, leaving tfp on the "=CanNotJdg=" header.
        Dim bRet As Boolean = MyBase.ReadFrom(tfp, nVersion)
        Dim sBuf() As String

        ' Skips the header line written by WriteTo.
        tfp.ReadLine()
        sBuf = Split(tfp.ReadLine(), ",")
        ' CBool accepts the "-1" or "0" text that WriteTo produces, because CInt(True) is -1 in
        ' Visual Basic. A number outside the Short range in the second field makes CShort fail,
        ' and the method returns False.
        mudtDB.bUsed = CBool(sBuf(0))
        mudtDB.nRateOfNG = CShort(sBuf(1))
        Return bRet
ED:
        bRet = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Return bRet
    End Function

    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ED

        Dim bRet As Boolean = MyBase.WriteTo(sw)

        sw.WriteLine("=CanNotJdg=")
        ' With Used True and RateOfNG 300 the line is "-1,300".
        sw.WriteLine("{0},{1}", CInt(mudtDB.bUsed), mudtDB.nRateOfNG)

        Return bRet
ED:
        bRet = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Return bRet
    End Function
#End Region

#Region "ICloneable Support"
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' MemberwiseClone copies mudtDB by value, so the clone's flag and rate change independently of
    ''' this object.
    ''' </summary>
    Public Shadows Function Clone() As clsCanNotJdg
        Dim objClone = DirectCast(Me.MemberwiseClone, clsCanNotJdg)
        Return objClone
    End Function
#End Region

End Class

''' <summary>
''' Settings for a common-defect check: an on/off flag plus counts of defects, population and line
''' range, defaulting to False, 3, 5 and 1.
''' </summary>
<Serializable()> _
Public Class clsCmmnDfct
    Inherits clsRecipeBase
    Implements ICloneable

#Region "Member Varibale"
    <Serializable()> Private Structure typDB
        Dim bUsed As Boolean
        Dim nNoOfDfcts As Short
        Dim nNoOfPopulation As Short
        Dim nLineRange As Short
    End Structure
    Private mudtDB As typDB
#End Region

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

#Region "Public Method"
    Public Property Used As Boolean
        Get
            Dim bRet As Boolean = False
            If mbValid = False Then Return bRet
            bRet = mudtDB.bUsed
            Return bRet
        End Get
        Set(ByVal value As Boolean)
            If mbValid = False Then Return
            mudtDB.bUsed = value
            mbModified = True
        End Set
    End Property

    ''' <summary>
    ''' Unlike Used, this property and the two after it read and write mudtDB directly, without
    ''' consulting mbValid or setting mbModified.
    ''' </summary>
    Public Property NoOfDfcts As Short
        Get
            Dim nRet As Short = mudtDB.nNoOfDfcts
            Return nRet
        End Get
        Set(ByVal value As Short)
            mudtDB.nNoOfDfcts = value
        End Set
    End Property

    Public Property NoOfPopulation As Short
        Get
            Dim nRet As Short = mudtDB.nNoOfPopulation
            Return nRet
        End Get
        Set(ByVal value As Short)
            mudtDB.nNoOfPopulation = value
        End Set
    End Property

    Public Property LineRange As Short
        Get
            Dim nRet As Short = mudtDB.nLineRange
            Return nRet
        End Get
        Set(ByVal value As Short)
            mudtDB.nLineRange = value
        End Set
    End Property
#End Region

#Region "Event"
    Protected Overrides Sub OnNew()
        On Error GoTo ED

        mudtDB.bUsed = False
        ' The same defaults are repeated in MakeNewRecipe; changing only one set makes a new
        ' object and a new recipe start from different values.
        mudtDB.nLineRange = 1
        mudtDB.nNoOfDfcts = 3
        mudtDB.nNoOfPopulation = 5
        Return
ED:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
#End Region

#Region "Overridable Method"
    Public Overrides Sub MakeNewRecipe(ByRef strWorkName As String, ByVal nCells As Short, ByVal nRows As Short, ByVal nSensors As Short, _
                                       ByVal nLines As Integer, ByVal nCrossLines As Integer, ByVal dPitch As Double, ByVal dCrossPitch As Double)
        On Error GoTo ED
        ' Resets the settings before the base call, mirroring OnNew, so the new recipe starts from
        ' the defaults.
        mudtDB.bUsed = False
        mudtDB.nLineRange = 1
        mudtDB.nNoOfDfcts = 3
        mudtDB.nNoOfPopulation = 5
        MyBase.MakeNewRecipe(strWorkName, nCells, nRows, nSensors, nLines, nCrossLines, dPitch, dCrossPitch)
        Return
ED:
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".MakeNewRecipe[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub
#End Region

#Region "Internal Method"
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ED

        ' The base section is read first; its result is returned unless parsing below fails.
        Dim bRet As Boolean = MyBase.ReadFrom(tfp, nVersion)
        Dim sBuf() As String

        tfp.ReadLine()
        ' The field order is Used, NoOfDfcts, NoOfPopulation, LineRange, matching WriteTo. For
        ' example, "0,3,5,1" restores the defaults, and a missing field or a non-numeric value
        ' sends control to ED.
        sBuf = Split(tfp.ReadLine(), ",")
        mudtDB.bUsed = CBool(sBuf(0))
        mudtDB.nNoOfDfcts = CShort(sBuf(1))
        mudtDB.nNoOfPopulation = CShort(sBuf(2))
        mudtDB.nLineRange = CShort(sBuf(3))

        Return bRet
ED:
        bRet = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Return bRet
    End Function

    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        On Error GoTo ED

        Dim bRet As Boolean = MyBase.WriteTo(sw)

        sw.WriteLine("=CommonDefects=")
        ' Writes the flag as an integer (-1 or 0) so that CBool in ReadFrom can convert it back.
        sw.WriteLine("{0},{1},{2},{3}", _
                                 CInt(mudtDB.bUsed), _
                                 mudtDB.nNoOfDfcts, _
                                 mudtDB.nNoOfPopulation, _
                                 mudtDB.nLineRange)
        Return bRet
ED:
        bRet = False
        clsUtility.MyMsgBox(LogPathAtNew, Me.GetType.ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        Return bRet
    End Function
#End Region

#Region "ICloneable Support"
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' The memberwise copy duplicates mudtDB by value, so editing the clone's counts leaves this
    ''' object unchanged.
    ''' </summary>
    Public Shadows Function Clone() As clsCmmnDfct
        Dim objClone = DirectCast(Me.MemberwiseClone, clsCmmnDfct)
        Return objClone
    End Function
#End Region

End Class
#End Region
