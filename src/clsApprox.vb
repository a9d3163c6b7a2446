' Holds approximation settings for a recipe section: a per-channel pair of line signal mode and
' standard line interval, plus six scalar settings. The constructor runs OnNew to fill defaults.
' The properties read or change the settings only while the base class's mbValid is True, and each
' change sets mbModified. WriteTo adds an "=Approximation=" section after the base class's output,
' and ReadFrom reads the same lines back in the same order, so the two must be changed together.
' Clone returns a copy whose per-channel array is its own.
Option Explicit On
Option Strict On

Imports System.IO
Imports Foundation.clsUtility

Public Class clsApprox
    Inherits clsRecipeBase
    Implements ICloneable

    ''' <summary>
    ''' The numbers, not the names, are what WriteTo stores and ReadFrom converts back with CType,
    ''' so renumbering a member changes how existing saved text is read.
    ''' </summary>
    Public Enum enuLineSigWay As Short
        FirstMax = 1
        SecondMax = 2
        AbsMax = 3
        AbsMinMax = 4
    End Enum
    ''' <summary>
    ''' Holds only value-type fields, which is why Clone can copy the whole array with a single
    ''' Array.Clone.
    ''' </summary>
    Public Structure typDB
        Public enmLineSigWay As enuLineSigWay
        Public nStdLineIntvl As Short
    End Structure
    ''' <summary>
    ''' Friend, so that clsCalcTh sizes its per-channel array from the same bound and both classes
    ''' accept the same nADCh range.
    ''' </summary>
    Friend Const cnMaxSgmnts_Align As Integer = Environment.clsEnvVars.cnADChsMax
    Private Const cnSgmntWidth As Integer = 100

    Private mudtDB(cnMaxSgmnts_Align - 1) As typDB
    Private mbUsed As Boolean
    Private mnCurveDgr As Short
    Private mnOverrupRate As Short
    Private mnNoOfSgmnts As Short
    Private mnSgmntWidth As Integer
    Private mnStartSgmnt As Integer

    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    ''' <summary>
    ''' While mbValid is False the getter returns a fallback and the setter discards the value
    ''' without setting mbModified. Every property here follows this pattern.
    ''' </summary>
    Public Property Used() As Boolean
        Get
            Used = False
            If mbValid = False Then Exit Property

            Used = mbUsed

        End Get
        Set(ByVal Value As Boolean)
            If mbValid = False Then Exit Property

            mbUsed = Value
            mbModified = True

        End Set
    End Property

    ''' <summary>
    ''' This is the default property, so obj(n) reaches channel n. nADCh is not range-checked, and
    ''' an out-of-range index raises IndexOutOfRangeException to the caller because the accessors
    ''' have no error handler.
    ''' </summary>
    Default Public Property StdLineIntvl(ByVal nADCh As Integer) As Short
        Get
            StdLineIntvl = 1
            If mbValid = False Then Exit Property

            StdLineIntvl = mudtDB(nADCh).nStdLineIntvl
        End Get
        Set(ByVal Value As Short)
            If mbValid = False Then Exit Property

            mudtDB(nADCh).nStdLineIntvl = Value
            mbModified = True

        End Set
    End Property

    Public Property CurveDgr() As Short
        Get
            CurveDgr = 7
            If mbValid = False Then Exit Property

            CurveDgr = mnCurveDgr

        End Get
        Set(ByVal Value As Short)
            If mbValid = False Then Exit Property

            mnCurveDgr = Value
            mbModified = True

        End Set
    End Property

    Public Property OverrupRate() As Short
        Get
            OverrupRate = 30
            If mbValid = False Then Exit Property

            OverrupRate = mnOverrupRate

        End Get
        Set(ByVal Value As Short)
            If mbValid = False Then Exit Property

            mnOverrupRate = Value
            mbModified = True

        End Set
    End Property

    Public Property NoOfSgmnts() As Short
        Get
            NoOfSgmnts = 3
            If mbValid = False Then Exit Property

            NoOfSgmnts = mnNoOfSgmnts

        End Get
        Set(ByVal Value As Short)
            If mbValid = False Then Exit Property

            mnNoOfSgmnts = Value
            mbModified = True

        End Set
    End Property

    Public Property SgmntWidth() As Integer
        Get
            SgmntWidth = cnSgmntWidth
            If mbValid = False Then Exit Property

            SgmntWidth = mnSgmntWidth

        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property

            mnSgmntWidth = Value
            mbModified = True

        End Set
    End Property
    Public Property StartSgmnt() As Integer
        Get
            StartSgmnt = cnSgmntWidth
            If mbValid = False Then Exit Property

            StartSgmnt = mnStartSgmnt

        End Get
        Set(ByVal Value As Integer)
            If mbValid = False Then Exit Property

            mnStartSgmnt = Value
            mbModified = True

        End Set
    End Property

    Public Property LineSigWay(ByVal nADCh As Integer) As enuLineSigWay
        Get
            LineSigWay = enuLineSigWay.SecondMax
            If mbValid = False Then Exit Property

            LineSigWay = mudtDB(nADCh).enmLineSigWay
        End Get
        Set(ByVal Value As enuLineSigWay)
            If mbValid = False Then Exit Property

            mudtDB(nADCh).enmLineSigWay = Value
            mbModified = True

        End Set
    End Property

    ''' <summary>
    ''' Sets every channel to SecondMax with interval 1, and sets scalar defaults equal to each
    ''' getter's fallback. A fresh object therefore reports the same values whether or not mbValid
    ''' is set.
    ''' </summary>
    Protected Overrides Sub OnNew()
        On Error GoTo ErrorHandle
        Dim nADC As Integer

        For nADC = 0 To UBound(mudtDB)
            With mudtDB(nADC)
                .enmLineSigWay = enuLineSigWay.SecondMax
                .nStdLineIntvl = 1
            End With
        Next
        mbUsed = False
        mnCurveDgr = 7
        mnOverrupRate = 30
        mnNoOfSgmnts = 3
        mnSgmntWidth = cnSgmntWidth
        mnStartSgmnt = cnSgmntWidth
        Exit Sub

ErrorHandle:
        MyMsgBox(LogPathAtNew, Me.GetType.ToString() & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>
    ''' Returns the base result, or False after showing the message if a line here fails. Fields
    ''' assigned before the failure keep their new values. A row with fewer than 65 fields, or
    ''' non-numeric text, stops the read.
    ''' </summary>
    Friend Overrides Function ReadFrom(ByRef tfp As StringReader, ByVal nVersion As Integer) As Boolean
        On Error GoTo ErrorHandle
        Dim nSect As Integer
        Dim nADC As Integer
        Dim nADCh As Integer
        Dim buf1() As String

        ' Reads back exactly what WriteTo writes: the header, 6 SigWay rows, 6 Intvl rows and the
        ' Approximation line. Field 0 of each line is its label.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)
        tfp.ReadLine() ' Section Header
        nADCh = 0
        For nADC = 0 To 5
            buf1 = Split(tfp.ReadLine, ",")
            For nSect = 0 To 63
                ' nADCh carries on across rows, so row r, column c lands at index r * 64 + c; for
                ' example, row 2, column 5 lands at 133.
                mudtDB(nADCh).enmLineSigWay = CType(CInt(buf1(nSect + 1)), enuLineSigWay)
                nADCh = nADCh + 1
            Next
        Next
        nADCh = 0
        For nADC = 0 To 5
            buf1 = Split(tfp.ReadLine, ",")
            For nSect = 0 To 63
                mudtDB(nADCh).nStdLineIntvl = CShort(buf1(nSect + 1))
                nADCh = nADCh + 1
            Next
        Next
        buf1 = Split(tfp.ReadLine, ",")
        ' CBool accepts the -1 or 0 that WriteTo produces from CInt(mbUsed).
        mbUsed = CBool(buf1(1))
        mnCurveDgr = CShort(buf1(2))
        mnOverrupRate = CShort(buf1(3))
        mnNoOfSgmnts = CShort(buf1(4))
        mnSgmntWidth = CInt(buf1(5))
        mnStartSgmnt = CInt(buf1(6))
        Exit Function

ErrorHandle:
        ReadFrom = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString() & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Friend Overrides Function WriteTo(ByRef sw As StreamWriter) As Boolean
        On Error GoTo ErrorHandle
        Dim nSect As Integer
        Dim nADC As Integer
        Dim nADCh As Integer
        Dim sb As New System.Text.StringBuilder

        WriteTo = MyBase.WriteTo(sw)
        sw.WriteLine("=Approximation=")
        nADCh = 0
        For nADC = 0 To 5
            sb.Clear()
            sb.Append(String.Format("SigWay{0},", nADC))
            For nSect = 0 To 63
                sb.Append(CInt(mudtDB(nADCh).enmLineSigWay))
                sb.Append(",")
                nADCh = nADCh + 1
            Next
            ' Drops the comma left after the 64th value, so each row has its label plus 64 fields.
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next
        nADCh = 0
        For nADC = 0 To 5
            sb.Clear()
            sb.Append(String.Format("Intvl{0},", nADC))
            For nSect = 0 To 63
                sb.Append(mudtDB(nADCh).nStdLineIntvl)
                sb.Append(",")
                nADCh = nADCh + 1
            Next
            sb.Remove(sb.Length - 1, 1)
            sw.WriteLine(sb.ToString())
        Next
        sb.Clear()
        ' CInt of a Boolean gives -1 for True, so the defaults write
        ' Approximation,0,7,30,3,100,100.
        sb.Append(String.Format("Approximation,{0},{1},{2},{3},{4},{5}", _
                                CInt(mbUsed), mnCurveDgr, mnOverrupRate, mnNoOfSgmnts, mnSgmntWidth, mnStartSgmnt))
        sw.WriteLine(sb.ToString())
        Exit Function

ErrorHandle:
        WriteTo = False
        MyMsgBox(LogPathAtNew, Me.GetType.ToString() & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' MemberwiseClone copies only the array reference, so the array is cloned separately. Without
    ''' this, the copy and the original would edit the same per-channel entries.
    ''' </summary>
    Public Overloads Function Clone() As clsApprox
        Dim Work As clsApprox

        Work = DirectCast(Me.MemberwiseClone(), clsApprox)
        Work.mudtDB = DirectCast(mudtDB.Clone(), clsApprox.typDB())
        Return Work
    End Function

End Class
