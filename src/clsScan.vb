' Keeps the scan section of a recipe as an ordered list of clsScanDB objects, each holding one
' scan's sensor type, directions, distance, control value, link to another scan, and per-channel
' row, cell and sensor numbers. Most public properties take a scan index, check mbValid and the
' index range, then read or write the matching clsScanDB, and the setters set mbModified. ReadFrom
' and WriteTo move one fixed text layout after the base class's own section, and channel, cell and
' sensor counts must be set before the lists that depend on them. The multi-scan helpers follow
' LinkedScanNo from scan to scan. The search helpers find which scan and channel hold a given cell
' or sensor number.
Option Explicit On
Option Strict On

Imports Foundation
Imports Environment

<Serializable()> _
Partial Public Class clsScan
    Inherits clsRecipeBase
    Implements ICloneable

#Region "********** Definition of scan data **********"
    'Scan data
    Private malScan As ArrayList     'Scan 0-14

    'Sensor type of a scan
    Public Enum enuSensorType
        ''' <summary>
        ''' These numeric values are written to the recipe file with CInt and read back with CType,
        ''' so changing them changes what stored recipes mean.
        ''' </summary>
        OS = 0
        PDS = 1
        ELF = 2
        ELFCalib = 3
        ELFCntct = 4
    End Enum

    'Scan direction along the lines
    Public Enum enuLineDir
        ''' <summary>
        ''' No explicit values are given, so Ascending is 0 and Descending is 1, and those integers
        ''' are what WriteTo stores.
        ''' </summary>
        Ascending
        Descending
    End Enum

    'Direction of the axis
    Public Enum enuDir
        ''' <summary>
        ''' The only member is 0, but ReadFrom casts the stored integer with CType, which accepts
        ''' any integer without checking it against the members.
        ''' </summary>
        PlusDir
    End Enum

    'Row, cells and sensors of one channel
    Private Structure typChScanDB
        ''' <summary>
        ''' One channel of a scan; nNoOfCells and nNoOfSensors are kept equal to the lengths of
        ''' nCellNo and nSensorNo by the clsScanDB setters, and the arrays are Nothing when the
        ''' counts are zero.
        ''' </summary>
        Dim nRowNo As Short
        Dim nNoOfCells As Short
        Dim nCellNo() As Short
        Dim nNoOfSensors As Short
        Dim nSensorNo() As Short
    End Structure

#End Region

#Region "---------- Number of scan ----------"
    'Number of scan
    Public ReadOnly Property NoOfScans() As Short

        Get
            ' Gives 0 while mbValid is False, so callers cannot tell an invalid recipe from one
            ' with no scans.
            Dim lRet As Short

            'Initialization
            lRet = 0

            If Not mbValid Then

            Else
                lRet = CShort(malScan.Count)
            End If

            'Return value
            Return lRet
        End Get

    End Property

    'Number of OS scan
    Public ReadOnly Property NoOfOSScans() As Short

        Get
            ' Counts plain OS scans together with all three ELF variants; for types OS, PDS, ELF,
            ' ELFCntct the result is 3.
            Dim lRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            lRet = 0

            If Not mbValid Then

            Else
                For Each objScanDB In malScan
                    With objScanDB
                        Select Case .SensorType
                            Case enuSensorType.OS, enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                                lRet += 1S
                        End Select
                    End With
                Next
            End If

            'Return value
            Return lRet
        End Get

    End Property

    'Number of PDS scan
    Public ReadOnly Property NoOfPDSScans() As Short

        Get
            ' Counts only scans whose type is exactly PDS.
            Dim lRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            lRet = 0

            If Not mbValid Then

            Else
                For Each objScanDB In malScan
                    With objScanDB
                        Select Case .SensorType
                            Case enuSensorType.PDS
                                lRet += 1S
                        End Select
                    End With
                Next
            End If

            'Return value
            Return lRet
        End Get

    End Property

    'Number of specific type of scan
    Public ReadOnly Property NoOfScans(ByVal enmSenType As enuSensorType) As Short

        Get
            ' Select Case with a variable case compares each scan's type for equality with
            ' enmSenType, so this counts one exact type. The class's default member forwards here,
            ' so objScan(enuSensorType.PDS) gives the PDS count.
            Dim lRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            lRet = 0

            If Not mbValid Then

            Else
                For Each objScanDB In malScan
                    With objScanDB
                        Select Case .SensorType
                            Case enmSenType
                                lRet += 1S
                        End Select
                    End With
                Next
            End If

            'Return value
            Return lRet
        End Get

    End Property

    'Number of specific type of scan (default member)
    Default Public ReadOnly Property Item(ByVal enmSenType As enuSensorType) As Short

        Get
            'Return value
            Return NoOfScans(enmSenType)
        End Get

    End Property

    'Number of NC-OS scan
    Public ReadOnly Property NoOfNCOSScans() As Short

        Get
            ' Counts only plain OS scans, unlike NoOfOSScans, which also counts the ELF variants;
            ' for OS, ELF, OS it gives 2.
            Dim lRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            lRet = 0

            If Not mbValid Then

            Else
                For Each objScanDB In malScan
                    With objScanDB
                        Select Case .SensorType
                            Case enuSensorType.OS
                                lRet += 1S
                        End Select
                    End With
                Next
            End If

            'Return value
            Return lRet
        End Get

    End Property

    'Number of ELF scan
    Public ReadOnly Property NoOfELFScans() As Short

        Get
            ' Counts ELF, ELFCalib and ELFCntct scans together.
            Dim lRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            lRet = 0

            If Not mbValid Then

            Else
                For Each objScanDB In malScan
                    With objScanDB
                        Select Case .SensorType
                            Case enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                                lRet += 1S
                        End Select
                    End With
                Next
            End If

            'Return value
            Return lRet
        End Get

    End Property

    'Scan No of specific ELF scan
    Public ReadOnly Property ELFScanNo(ByVal nIdx As Integer) As Short

        Get
            ' Turns a position among ELF-family scans into a scan index. For types OS, ELF, PDS,
            ' ELFCalib and nIdx 1, the first ELF scan raises lELFNo to 1 and the loop stops at
            ' ELFCalib with lRet 3. When fewer ELF-family scans exist than nIdx+1, the loop runs
            ' out and the result equals the number of scans.
            Dim lRet As Short
            Dim objScanDB As clsScanDB
            Dim lELFNo As Integer

            'Initialization
            lELFNo = 0
            lRet = 0

            If Not mbValid Then

            Else
                For Each objScanDB In malScan
                    With objScanDB
                        Select Case .SensorType
                            Case enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                                If nIdx = lELFNo Then
                                    Exit For
                                Else
                                    lELFNo += 1
                                End If
                        End Select
                    End With
                    ' Runs for every scan passed, whatever its type, so lRet counts scan positions
                    ' rather than ELF scans; Exit For skips it for the matching scan.
                    lRet += 1S
                Next
            End If

            'Return value
            Return lRet
        End Get

    End Property
#End Region

#Region "Sensor type"
    'Sensor type
    Public Property SensorType(ByVal nScanNo As Short) As enuSensorType

        Get
            ' Gives OS when mbValid is False or the list is empty.
            Dim objScanDB As clsScanDB
            Dim enmRet As enuSensorType

            'Initialization
            objScanDB = Nothing
            enmRet = enuSensorType.OS

            If Not mbValid Then

            Else
                If malScan.Count > 0 Then
                    ' Only emptiness is checked here, so nScanNo must lie between 0 and
                    ' NoOfScans-1 or the list raises an error.
                    enmRet = CType(malScan(CInt(nScanNo)), clsScanDB).SensorType
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return enmRet
        End Get

        Set(ByVal Value As enuSensorType)
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            ' Needs the same index range as the getter; a write into an existing scan marks the
            ' recipe modified.
            If malScan.Count > 0 Then
                CType(malScan(CInt(nScanNo)), clsScanDB).SensorType = Value
                objScanDB = Nothing

                'Modify status
                mbModified = True
            End If
        End Set

    End Property

#End Region

#Region "---------- Scan Dir ----------"
    ''' <summary>
    ''' Out-of-range indexes read as Ascending and writes to them are ignored without touching
    ''' mbModified.
    ''' </summary>
    Public Property ScanDir(ByVal nScan As Short) As enuLineDir

        Get
            Dim enmRet As enuLineDir = enuLineDir.Ascending
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    enmRet = CType(malScan(CInt(nScan)), clsScanDB).ScanDir
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return enmRet
        End Get

        Set(ByVal Value As enuLineDir)
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            If nScan >= 0 AndAlso malScan.Count > nScan Then
                CType(malScan(CInt(nScan)), clsScanDB).ScanDir = Value
                objScanDB = Nothing

                'Modify status
                mbModified = True
            End If
        End Set

    End Property

    ''' <summary>
    ''' Out-of-range indexes read as PlusDir and writes to them are ignored.
    ''' </summary>
    Public Property AxisDir(ByVal nScan As Short) As enuDir

        Get
            Dim enmRet As enuDir = enuDir.PlusDir
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    enmRet = CType(malScan(CInt(nScan)), clsScanDB).AxisDir
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return enmRet
        End Get

        Set(ByVal Value As enuDir)
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            If nScan >= 0 AndAlso malScan.Count > nScan Then
                CType(malScan(CInt(nScan)), clsScanDB).AxisDir = Value
                objScanDB = Nothing

                'Modify status
                mbModified = True
            End If
        End Set

    End Property

#End Region

#Region "---------- Distance ----------"
    ''' <summary>
    ''' Out-of-range indexes read as 0; SaveDistance, RestoreDistance and DevideDistance go through
    ''' this property, so their writes also set mbModified.
    ''' </summary>
    Public Property Distance(ByVal nScan As Short) As Integer

        Get
            Dim lRet As Integer
            Dim objScanDB As clsScanDB

            'Initialization
            lRet = 0
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    lRet = CType(malScan(CInt(nScan)), clsScanDB).Distance
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return lRet
        End Get

        Set(ByVal Value As Integer)
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            If nScan >= 0 AndAlso malScan.Count > nScan Then
                CType(malScan(CInt(nScan)), clsScanDB).Distance = Value
                objScanDB = Nothing

                'Modify status
                mbModified = True
            End If
        End Set

    End Property
#End Region

#Region "Control data"
    'Control data
    Public Property CtrlData(ByVal nScan As Short) As Short

        Get
            ' Out-of-range indexes read as 0 and writes to them are ignored.
            Dim nRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = 0
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    nRet = CType(malScan(CInt(nScan)), clsScanDB).CtrlData
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

        Set(ByVal Value As Short)
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            If nScan >= 0 AndAlso malScan.Count > nScan Then
                CType(malScan(CInt(nScan)), clsScanDB).CtrlData = Value
                objScanDB = Nothing

                'Modify status
                mbModified = True
            End If
        End Set

    End Property

#End Region

#Region "---------- Linked Scan No ----------"
    ''' <summary>
    ''' IsMultiScan and GetScanNoInMultiScan read this value as the index of the next scan in a
    ''' multi scan, with a scan pointing at itself ending the chain. An out-of-range index reads as
    ''' 0, which the walkers treat as a link to scan 0.
    ''' </summary>
    Public Property LinkedScanNo(ByVal nScan As Short) As Short

        Get
            Dim nRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = 0
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    nRet = CType(malScan(CInt(nScan)), clsScanDB).LinkedScanNo
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

        Set(ByVal Value As Short)
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            If nScan >= 0 AndAlso malScan.Count > nScan Then
                CType(malScan(CInt(nScan)), clsScanDB).LinkedScanNo = Value
                objScanDB = Nothing

                'Modify status
                mbModified = True
            End If
        End Set

    End Property

#End Region

#Region "---------- Number of channels ----------"
    'Number of channels
    Public Property NoOfChs(ByVal nScan As Short) As Short

        Get
            ' Gives 0 when mbValid is False or the index is out of range.
            Dim nRet As Short

            'Initialization
            nRet = 0

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    nRet = CType(malScan(CInt(nScan)), clsScanDB).NoOfChs
                End If
            End If

            'Return value
            Return nRet
        End Get

        Set(ByVal value As Short)

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            ' Setting a positive count reallocates the scan's channel array without preserving it,
            ' so every row, cell and sensor entry of that scan is cleared; set this before filling
            ' channel data.
            If nScan >= 0 AndAlso malScan.Count > nScan Then
                CType(malScan(CInt(nScan)), clsScanDB).NoOfChs = value

                'Modify status
                mbModified = True
            End If
        End Set

    End Property

#End Region

#Region "---------- Row No. ----------"
    'Row No
    Public Property RowNo(ByVal nScan As Short, ByVal nChIdx As Short) As Short

        Get
            ' Returns 0 when either the scan or the channel index is out of range; clsScanDB
            ' checks the channel index.
            Dim nRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = 0
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                    nRet = objScanDB.RowNo(nChIdx)
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

        Set(ByVal Value As Short)
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            ' A channel index outside the scan's channel count is ignored by clsScanDB, but
            ' mbModified is still set because only the scan index is checked here.
            If nScan >= 0 AndAlso malScan.Count > nScan Then
                objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                objScanDB.RowNo(nChIdx) = Value
                objScanDB = Nothing

                'Modify status
                mbModified = True
            End If
        End Set

    End Property
#End Region

#Region "---------- Number of cells ----------"
    'Number of cells
    Public Property NoOfCells(ByVal nScan As Short, ByVal nChIdx As Short) As Short

        Get
            ' Reads the cell count of one channel; 0 for any out-of-range index.
            Dim nRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = 0
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                    nRet = objScanDB.NoOfCells(nChIdx)
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

        Set(ByVal Value As Short)
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            ' Resizing keeps existing cell numbers up to the new length and adds zeros beyond it;
            ' a count of 0 or less drops the list.
            If nScan >= 0 AndAlso malScan.Count > nScan Then
                objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                objScanDB.NoOfCells(nChIdx) = Value
                objScanDB = Nothing

                'Modify status
                mbModified = True
            End If
        End Set

    End Property
#End Region

#Region "Cell No"
    'Cell No
    Public Property CellNo(ByVal nScan As Short, ByVal nChIdx As Short, ByVal nIdx As Short) As Short

        Get
            ' nIdx must not be negative: clsScanDB only checks it against the cell count, so a
            ' negative value indexes the array directly and raises an error.
            Dim nRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = 0
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                    nRet = objScanDB.CellNo(nChIdx, nIdx)
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

        Set(ByVal Value As Short)
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            ' Writes past the channel's cell count are ignored inside clsScanDB, yet mbModified is
            ' still set here.
            If nScan >= 0 AndAlso malScan.Count > nScan Then
                objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                objScanDB.CellNo(nChIdx, nIdx) = Value
                objScanDB = Nothing

                'Modify status
                mbModified = True
            End If
        End Set

    End Property

    'Cell nos in each channel
    Public ReadOnly Property Cells(ByVal nScan As Short, ByVal nChIdx As Short) As Short()

        Get
            ' Returns the channel's own cell array rather than a copy, so changes made by the
            ' caller alter the scan; Nothing when the channel has no cells or an index is out of
            ' range.
            Dim nRet() As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = Nothing
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                    nRet = objScanDB.Cells(nChIdx)
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

    End Property

#End Region

#Region "---------- Number of sensors ----------"
    'Number of sensors in specific channel
    Public Property NoOfSensors(ByVal nScan As Short, ByVal nChIdx As Short) As Short

        Get
            ' Reads one channel's sensor count; 0 for any out-of-range index.
            Dim nRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = 0
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                    nRet = objScanDB.NoOfSensors(nChIdx)
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

        Set(ByVal Value As Short)
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            ' As with NoOfCells, existing sensor numbers are kept up to the new length and a count
            ' of 0 or less drops the list.
            If nScan >= 0 AndAlso malScan.Count > nScan Then
                objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                objScanDB.NoOfSensors(nChIdx) = Value
                objScanDB = Nothing

                'Modify status
                mbModified = True
            End If
        End Set

    End Property

    'Number of sensors in specific scan
    Public ReadOnly Property NoOfSensors(ByVal nScan As Short) As Short

        Get
            ' Adds up the sensor counts of all channels in one scan; channels with sensor counts
            ' 2, 0 and 3 give 5.
            Dim nRet As Short
            Dim objScanDB As clsScanDB
            Dim nIdx As Integer

            'Initialization
            nRet = 0
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                    nRet = 0
                    For nIdx = 0 To objScanDB.NoOfChs - 1
                        nRet += objScanDB.NoOfSensors(CShort(nIdx))
                    Next
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

    End Property

#End Region

#Region "Sensor No"
    'Sensor No
    Public Property SensorNo(ByVal nScan As Short, ByVal nChIdx As Short, ByVal nIdx As Short) As Short

        Get
            ' Same index rules as CellNo: the channel index is range-checked and a negative nIdx
            ' is not.
            Dim nRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = 0
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                    nRet = objScanDB.SensorNo(nChIdx, nIdx)
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

        Set(ByVal Value As Short)
            Dim objScanDB As clsScanDB

            'Initialization
            objScanDB = Nothing

            'Abort processing if data not loaded properly
            If Not mbValid Then Exit Property

            ' Writes beyond the channel's sensor count are ignored inside clsScanDB while
            ' mbModified is still set.
            If nScan >= 0 AndAlso malScan.Count > nScan Then
                objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                objScanDB.SensorNo(nChIdx, nIdx) = Value
                objScanDB = Nothing

                'Modify status
                mbModified = True
            End If
        End Set

    End Property

    'Sensor nos in each channel
    Public ReadOnly Property SensorNos(ByVal nScan As Short, ByVal nChIdx As Short) As Short()

        Get
            ' Returns the channel's own sensor array, not a copy, in stored order; Nothing when
            ' empty or out of range.
            Dim nRet() As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = Nothing
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                    nRet = objScanDB.SensorNos(nChIdx)
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

    End Property

    ''' <summary>
    ''' Returns an ascending copy, so sorting it leaves the stored order untouched.
    ''' </summary>
    Public ReadOnly Property SortedSensorNos(ByVal nScan As Short, ByVal nChIdx As Short) As Short()

        Get
            Dim nRet() As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = Nothing
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                    nRet = objScanDB.SortedSensorNos(nChIdx)
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

    End Property

    ''' <summary>
    ''' Merges the sensor numbers of every channel of one scan into one ascending array, keeping
    ''' duplicates. Channels holding 5,2 and 7,2 give 2,2,5,7.
    ''' </summary>
    Public ReadOnly Property SortedSensorNos(ByVal nScan As Short) As Short()

        Get
            Dim nRet() As Short
            Dim objScanDB As clsScanDB
            Dim nChIdx As Short
            Dim nChADChNos() As Short
            Dim nADChNos() As Short
            Dim nSenIdx As Integer
            Dim nNoOfSensors As Integer

            'Initialization
            nRet = Nothing
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    nNoOfSensors = NoOfSensors(nScan)
                    ' The buffer is sized from the channel counts, which the clsScanDB setters
                    ' keep equal to the array lengths; with no sensors at all ReDim to -1 gives an
                    ' empty array rather than Nothing.
                    ReDim nADChNos(nNoOfSensors - 1)
                    nSenIdx = 0

                    objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                    For nChIdx = 0S To CShort(objScanDB.NoOfChs - 1S)
                        'ADCh no
                        nChADChNos = objScanDB.SensorNos(nChIdx)
                        If nChADChNos IsNot Nothing Then
                            ' Each channel's block is copied at the running offset nSenIdx;
                            ' channels with no sensors hold Nothing and are skipped.
                            Array.Copy(nChADChNos, 0, nADChNos, nSenIdx, nChADChNos.Length)
                            nSenIdx += nChADChNos.Length
                        End If
                    Next
                    objScanDB = Nothing
                    ' Sorting happens once after all channels are copied, so channel order has no
                    ' effect on the result.
                    Array.Sort(nADChNos)
                    nRet = nADChNos
                End If
            End If

            'Return value
            Return nRet
        End Get

    End Property

    ''' <summary>
    ''' Ascending copy of one channel's cell numbers, or Nothing.
    ''' </summary>
    Public ReadOnly Property SortedCells(ByVal nScan As Short, ByVal nChIdx As Short) As Short()

        Get
            Dim nRet() As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = Nothing
            objScanDB = Nothing

            If Not mbValid Then

            Else
                If nScan >= 0 AndAlso malScan.Count > nScan Then
                    objScanDB = CType(malScan(CInt(nScan)), clsScanDB)
                    nRet = objScanDB.SortedCells(nChIdx)
                    objScanDB = Nothing
                End If
            End If

            'Return value
            Return nRet
        End Get

    End Property

    'Get order from sensornos in the scan data
    Public ReadOnly Property SensorOrder(ByVal nScanNo As Short, ByVal nChIdx As Short, ByVal nADChNo As Short) As Short

        Get
            ' Gives the rank of nADChNo among the channel's sensor numbers after sorting, or -1
            ' when it is absent.
            Dim nRet As Short
            Dim objScanDB As clsScanDB

            'Initialization
            nRet = 0
            objScanDB = Nothing

            ' No mbValid or range check is made here, so the scan index must exist, the channel
            ' index must be valid and the channel must have sensors, or an error is raised.
            objScanDB = CType(malScan(CInt(nScanNo)), clsScanDB)
            nRet = objScanDB.SensorOrder(nChIdx, nADChNo)
            objScanDB = Nothing

            'Return value
            Return nRet
        End Get

    End Property

#End Region

#Region "First OSScan No"
    ''' <summary>
    ''' Index of the first OS-family scan (OS or any ELF type); gives 0 both when scan 0 matches and
    ''' when none does, and reads the list even when mbValid is False.
    ''' </summary>
    Public ReadOnly Property FirstOSScanNo() As Short

        Get
            Dim nRet As Short
            Dim objScanDB As clsScanDB
            Dim lIdx As Integer

            'Initialization
            nRet = 0

            For lIdx = 0 To malScan.Count - 1
                objScanDB = CType(malScan(lIdx), clsScanDB)
                With objScanDB
                    Select Case .SensorType
                        Case enuSensorType.OS, enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                            nRet = CShort(lIdx)
                            Exit For
                    End Select
                End With
            Next

            'Return value
            Return nRet
        End Get

    End Property
#End Region

#Region "---------- I/O of scan ----------"

#Region "Last OSScan No"
    ''' <summary>
    ''' Index of the last OS-family scan, searching backwards; 0 when none exists, the same value as
    ''' a match at scan 0.
    ''' </summary>
    Public ReadOnly Property LastOSScanNo() As Short

        Get
            Dim nRet As Short
            Dim objScanDB As clsScanDB
            Dim lIdx As Integer

            'Initialization
            nRet = 0

            For lIdx = malScan.Count - 1 To 0 Step -1
                objScanDB = CType(malScan(lIdx), clsScanDB)
                With objScanDB
                    Select Case .SensorType
                        Case enuSensorType.OS, enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                            nRet = CShort(lIdx)
                            Exit For
                    End Select
                End With
            Next

            'Return value
            Return nRet
        End Get

    End Property

    'Last OS SCan No
    Public ReadOnly Property LastOSScan() As clsScanDB

        Get
            ' Returns the last OS-family scan object itself, not a copy, or Nothing when there is
            ' none or the list is empty.
            Dim objScanDB As clsScanDB
            Dim objLastOSScan As clsScanDB
            Dim lIdx As Integer

            'Initialization
            objScanDB = Nothing
            objLastOSScan = Nothing

            For lIdx = malScan.Count - 1 To 0 Step -1
                objScanDB = CType(malScan(lIdx), clsScanDB)
                With objScanDB
                    Select Case .SensorType
                        Case enuSensorType.OS, enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                            objLastOSScan = CType(malScan(lIdx), clsScanDB)
                            Exit For
                    End Select
                End With
            Next

            'Return value
            Return objLastOSScan
        End Get

    End Property
#End Region

#Region "First PDSScan No"
    ''' <summary>
    ''' Index of the first PDS scan; 0 when none exists.
    ''' </summary>
    Public ReadOnly Property FirstPDSScanNo() As Short

        Get
            Dim nRet As Short
            Dim objScanDB As clsScanDB
            Dim lIdx As Integer

            'Initialization
            nRet = 0

            For lIdx = 0 To malScan.Count - 1
                objScanDB = CType(malScan(lIdx), clsScanDB)
                With objScanDB
                    Select Case .SensorType
                        Case enuSensorType.PDS
                            nRet = CShort(lIdx)
                            Exit For
                    End Select
                End With
            Next

            'Return value
            Return nRet
        End Get

    End Property
#End Region

#End Region

#Region "DB of scans"
    'Scan DB
    Public Property ScanDB(ByVal nScanNo As Short) As clsScanDB
        Get
            ' No range check: nScanNo must be a valid index. The object itself is returned, so
            ' changes made through it reach this list directly.
            Dim objScanDB As clsScanDB

            objScanDB = CType(malScan(nScanNo), clsScanDB)

            'Return value
            Return objScanDB
        End Get
        Set(ByVal value As clsScanDB)
            ' Replaces the stored object at an existing index; the list does not grow here.
            malScan(nScanNo) = value
        End Set
    End Property

    'Clear values
    Public Sub ClearScanData()

        ' Empties the list without touching mbModified or mbValid.
        malScan.Clear()

    End Sub

    'Add values
    Public Sub AddScan(ByRef objScan As clsScanDB)

        ' Appends at the end without changing any LinkedScanNo; this is the only way to add past
        ' the last index, since InsScan needs an existing one.
        malScan.Add(objScan)

    End Sub

    'Insert values
    Public Sub InsScan(ByRef objScan As clsScanDB, ByVal nIdx As Integer)
        ' Inserts before an existing index only; an index equal to the count or larger, or a
        ' negative one, does nothing.
        Dim lIdx As Integer
        Dim objScanDB As clsScanDB

        If nIdx >= 0 AndAlso malScan.Count > nIdx Then
            malScan.Insert(nIdx, objScan)

            'Update linked scannos
            For lIdx = nIdx + 1 To malScan.Count - 1
                ' Every scan after the inserted one has its LinkedScanNo raised by 1, whatever it
                ' points to. With scans 2→3→3 and an insert at 2, the old scans move to 3 and 4
                ' and their links become 4 and 4.
                objScanDB = CType(malScan(lIdx), clsScanDB)
                objScanDB.LinkedScanNo = objScanDB.LinkedScanNo + 1S
            Next
        End If

    End Sub

    'Delete values
    Public Sub DelScan(ByVal nIdx As Integer)
        ' Removes one scan and lowers LinkedScanNo by 1 on each scan that moved down; scans before
        ' nIdx keep their links.
        Dim lIdx As Integer
        Dim objScanDB As clsScanDB

        If nIdx >= 0 AndAlso malScan.Count > nIdx Then
            malScan.RemoveAt(nIdx)

            ' When the last scan was removed no scan moved, so there is nothing to relink.
            If malScan.Count <= nIdx Then Exit Sub
            For lIdx = nIdx To malScan.Count - 1
                objScanDB = CType(malScan(lIdx), clsScanDB)
                objScanDB.LinkedScanNo = objScanDB.LinkedScanNo - 1S
            Next
        End If

    End Sub

    'Move up values
    Public Sub MvUpScan(ByVal nIdx As Integer)
        ' Swaps a scan with the one before it; index 0 cannot move up. LinkedScanNo values are
        ' left unchanged.
        Dim objScan As clsScanDB
        Dim objScanUp As clsScanDB

        If nIdx >= 1 AndAlso malScan.Count > nIdx Then
            objScan = CType(malScan(nIdx), clsScanDB)
            objScanUp = CType(malScan(nIdx - 1), clsScanDB)
            malScan(nIdx) = objScanUp
            malScan(nIdx - 1) = objScan
        End If

    End Sub

    'Move down values
    Public Sub MvDwnScan(ByVal nIdx As Integer)
        ' Swaps a scan with the one after it; the last scan cannot move down. LinkedScanNo values
        ' are left unchanged.
        Dim objScan As clsScanDB
        Dim objScanDwn As clsScanDB

        If nIdx >= 0 AndAlso malScan.Count - 1 > nIdx Then
            objScan = CType(malScan(nIdx), clsScanDB)
            objScanDwn = CType(malScan(nIdx + 1), clsScanDB)
            malScan(nIdx) = objScanDwn
            malScan(nIdx + 1) = objScan
        End If

    End Sub
#End Region

#Region "File reading methods"
    'Read recipe of scan
    Friend Overrides Function ReadFrom(ByRef tfp As System.IO.StringReader, ByVal nVersion As Integer) As Boolean
        ' Reads the layout WriteTo produces: a section header, "NoOfScans,N", then per scan a
        ' Params line, a NoOfChs line and, per channel, RowNo, NoOfCells with an optional list,
        ' and NoOfSensors with an optional list.
        Dim nIdx As Integer
        Dim lIdx As Integer
        Dim lIdx2 As Integer
        Dim objScanDB As clsScanDB
        Dim strBuffs() As String
        Dim lNoOfScans As Integer
        Dim nNoOfChs As Short
        Dim nCount As Short

        ' Any error after this point, such as a short text line leaving strBuffs too small or a
        ' non-numeric field failing CInt or CShort, jumps to ErrorHandler.
        On Error GoTo ErrorHandler

        ' The result is the base class's result; reading the scan section afterwards only changes
        ' it to False on an error.
        ReadFrom = MyBase.ReadFrom(tfp, nVersion)

        '*Scan section
        tfp.ReadLine()
        ' The section header just read is not checked. Clearing first means a failed read leaves
        ' only the scans completed so far.
        malScan.Clear()
        ' Field 0 is the label and is not checked; field 1 holds the scan count.
        strBuffs = Split(tfp.ReadLine, ",")
        lNoOfScans = CInt(strBuffs(1))
        For lIdx = 0 To lNoOfScans - 1
            objScanDB = New clsScanDB
            strBuffs = Split(tfp.ReadLine, ",")
            ' Fields 1 to 6 are type, axis direction, scan direction, distance, control data and
            ' linked scan. "Params,1,0,1,2500,3,4" gives a PDS scan, PlusDir, Descending, distance
            ' 2500, control 3, link 4.
            objScanDB.SensorType = CType(CInt(strBuffs(1)), enuSensorType)
            objScanDB.AxisDir = CType(CInt(strBuffs(2)), enuDir)
            objScanDB.ScanDir = CType(CInt(strBuffs(3)), enuLineDir)
            objScanDB.Distance = CInt(strBuffs(4))
            objScanDB.CtrlData = CShort(strBuffs(5))
            objScanDB.LinkedScanNo = CShort(strBuffs(6))
            strBuffs = Split(tfp.ReadLine, ",")
            nNoOfChs = CShort(strBuffs(1))
            ' Must come before any row, cell or sensor value, because this setter allocates the
            ' channel array and writes to channels beyond it are ignored.
            objScanDB.NoOfChs = nNoOfChs
            For nIdx = 0 To nNoOfChs - 1
                strBuffs = Split(tfp.ReadLine, ",")
                objScanDB.RowNo(CShort(nIdx)) = CShort(strBuffs(1))

                strBuffs = Split(tfp.ReadLine, ",")
                nCount = CShort(strBuffs(1))
                ' Sizing the cell array here is what lets the CellNo writes below land; CellNo
                ' ignores indexes at or above the count.
                objScanDB.NoOfCells(CShort(nIdx)) = nCount
                ' The list line is there only for a count above 0.
                If nCount > 0 Then
                    ' The list has no label, so values start at field 0; "NoOfCells,3" is followed
                    ' by a text line such as "4,8,9".
                    strBuffs = Split(tfp.ReadLine, ",")
                    For lIdx2 = 0 To nCount - 1
                        objScanDB.CellNo(CShort(nIdx), CShort(lIdx2)) = CShort(strBuffs(lIdx2))
                    Next
                End If
                strBuffs = Split(tfp.ReadLine, ",")
                nCount = CShort(strBuffs(1))
                ' Sensors follow the same count-then-list rule as cells.
                objScanDB.NoOfSensors(CShort(nIdx)) = nCount
                If nCount > 0 Then
                    strBuffs = Split(tfp.ReadLine, ",")
                    For lIdx2 = 0 To nCount - 1
                        objScanDB.SensorNo(CShort(nIdx), CShort(lIdx2)) = CShort(strBuffs(lIdx2))
                    Next
                End If
            Next
            ' A scan is added only after all its text lines have parsed, so an error in the middle
            ' drops that scan.
            malScan.Add(objScanDB)
            objScanDB = Nothing
        Next

        'Return value
        Exit Function

ErrorHandler:
        ReadFrom = False
        ' The handler returns False and reports the error number and text through
        ' clsUtility.MyMsgBox.
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".ReadFrom[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Function

#End Region

#Region "File writing methods"
    'Write recipe of scan
    Friend Overrides Function WriteTo(ByRef sw As System.IO.StreamWriter) As Boolean
        ' Writes the text layout ReadFrom expects, in the same field order.
        Dim nIdx As Integer
        Dim lIdx As Integer
        Dim lIdx2 As Integer
        Dim objScanDB As clsScanDB
        ' One builder is cleared and reused for every cell and sensor list.
        Dim sb As New System.Text.StringBuilder
        Dim lCellNo As Integer
        Dim lSenNo As Integer

        On Error GoTo ErrorHandler

        ' The result is the base class's result, changed only to False if an error occurs below.
        WriteTo = MyBase.WriteTo(sw)

        '*Scan section
        sw.WriteLine("*Scan****************************************")
        ' Writes the count line that ReadFrom reads from field 1, for example "NoOfScans,3".
        sw.WriteLine("NoOfScans,{0}", malScan.Count)
        For lIdx = 0 To malScan.Count - 1
            objScanDB = CType(malScan(lIdx), clsScanDB)
            ' Enum fields are written as integers so ReadFrom can cast them back.
            sw.WriteLine("Params,{0},{1},{2},{3},{4},{5}", _
                         CInt(objScanDB.SensorType), _
                         CInt(objScanDB.AxisDir), _
                         CInt(objScanDB.ScanDir), _
                         objScanDB.Distance, _
                         objScanDB.CtrlData, _
                         objScanDB.LinkedScanNo)
            sw.WriteLine("NoOfChs,{0}", objScanDB.NoOfChs)
            For nIdx = 0 To objScanDB.NoOfChs - 1
                sw.WriteLine("RowNo,{0}", objScanDB.RowNo(CShort(nIdx)))

                sw.WriteLine("NoOfCells,{0}", objScanDB.NoOfCells(CShort(nIdx)))
                ' The list is written only for a count above 0, which ReadFrom relies on when
                ' deciding whether to read a list.
                If objScanDB.NoOfCells(CShort(nIdx)) > 0 Then
                    sb.Clear()
                    For lIdx2 = 0 To objScanDB.NoOfCells(CShort(nIdx)) - 1
                        lCellNo = objScanDB.CellNo(CShort(nIdx), CShort(lIdx2))
                        sb.Append(lCellNo)
                        sb.Append(",")
                    Next
                    ' Drops the trailing comma; cells 4, 8 and 9 build "4,8,9," and are written as
                    ' "4,8,9". A count above 0 ensures there is at least one character to remove.
                    sb.Remove(sb.Length - 1, 1)
                    sw.WriteLine(sb.ToString)
                End If
                sw.WriteLine("NoOfSensors,{0}", objScanDB.NoOfSensors(CShort(nIdx)))
                ' Sensors use the same count-then-optional-list rule as cells.
                If objScanDB.NoOfSensors(CShort(nIdx)) > 0 Then
                    sb.Clear()
                    For lIdx2 = 0 To objScanDB.NoOfSensors(CShort(nIdx)) - 1
                        lSenNo = objScanDB.SensorNo(CShort(nIdx), CShort(lIdx2))
                        sb.Append(lSenNo)
                        sb.Append(",")
                    Next
                    sb.Remove(sb.Length - 1, 1)
                    sw.WriteLine(sb.ToString)
                End If
            Next
            objScanDB = Nothing
        Next

        'Return value
        Exit Function

ErrorHandler:
        WriteTo = False
        ' The handler returns False and reports the error through clsUtility.MyMsgBox.
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".WriteTo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Function

#End Region

#Region "********** Multi scan **********"
#Region "IsMultiScan"
    ''' <summary>
    ''' Reports whether a scan starts a chain of linked scans and how many scans the chain holds, up
    ''' to 3. Returns False and leaves lNoOfScan unchanged when nScanNo is beyond the list.
    ''' </summary>
    Public Function IsMultiScan(ByVal nScanNo As Short, ByRef lNoOfScan As Integer) As Boolean
        Dim objScanDB As clsScanDB

        On Error GoTo ErrorHandler
        'No multi scan
        IsMultiScan = False
        ' lNoOfScan is not set on this path, so callers keep whatever value they passed in.
        If malScan.Count <= nScanNo Then Exit Function

        lNoOfScan = 1
        objScanDB = CType(malScan(nScanNo), clsScanDB)
        ' A scan linking to itself stands alone: the result is False with lNoOfScan 1.
        If objScanDB.LinkedScanNo = nScanNo Then Exit Function

        Dim lCnt As Integer = 1
        Dim lLnkScanNo As Integer = nScanNo
        ' Follows links until a scan points to itself or 3 scans have been counted. With 4→5, 5→6,
        ' 6→6 from scan 4, the count reaches 3. With 4→5, 5→5, it stops at 2. Longer chains are
        ' still reported as 3.
        While CType(malScan(lLnkScanNo), clsScanDB).LinkedScanNo <> lLnkScanNo AndAlso lCnt < 3
            lCnt += 1
            lLnkScanNo = CType(malScan(lLnkScanNo), clsScanDB).LinkedScanNo
        End While
        lNoOfScan = lCnt

        'In case of multi scan
        Return True

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".IsMultiScan[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        ' Returning Nothing from a Boolean function gives False.
        Return Nothing

    End Function
#End Region

#Region "Get MultiScanNo"
    ''' <summary>
    ''' Turns a multi-scan group index into the index of that group's first scan by stepping over
    ''' group sizes from scan 0. With groups of 2, 1 and 3 scans, nScanIdx 2 gives 0+2+1 = 3.
    ''' </summary>
    Public Function GetMultiScanNo(ByVal nScanIdx As Short, ByRef olMScanNo As Integer) As Boolean
        Dim lNoOfScan As Integer
        Dim nMultiCnt As Integer
        Dim nCnt As Integer

        On Error GoTo ErrorHandler
        'Initialization
        GetMultiScanNo = False
        nMultiCnt = 0
        nCnt = 0

        While nCnt < nScanIdx
            ' When IsMultiScan leaves the count unset because the index is past the list, the
            ' previous size is added again; before any call that value is 0.
            IsMultiScan(CShort(nMultiCnt), lNoOfScan)
            nMultiCnt += lNoOfScan
            nCnt += 1
        End While
        olMScanNo = nMultiCnt

        'When multi scanning
        Return True

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".GetMultiScanNo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
        ' Returning Nothing from a Boolean function gives False.
        Return Nothing

    End Function
#End Region

#Region "Get ScanNo in MultiScan"
    ''' <summary>
    ''' Follows LinkedScanNo up to lIdx steps from nScanNo and gives the scan reached. With 4→5→6→6,
    ''' lIdx 0 gives 4, 2 gives 6, and 5 also gives 6 because a self-link ends the walk. An
    ''' out-of-range nScanNo is returned unchanged.
    ''' </summary>
    Public Function GetScanNoInMultiScan(ByVal nScanNo As Short, ByVal lIdx As Integer) As Short
        Dim nNextScanNo As Short
        Dim nScanIdx As Short

        On Error GoTo ErrorHandler
        nScanIdx = 0
        GetScanNoInMultiScan = nScanNo

        If nScanNo < 0 OrElse malScan.Count <= nScanNo Then Exit Function

        nNextScanNo = CType(malScan(GetScanNoInMultiScan), clsScanDB).LinkedScanNo
        ' The walk also stops when a link points past the last scan, leaving the result at the
        ' scan holding that link.
        While nNextScanNo < malScan.Count AndAlso GetScanNoInMultiScan <> nNextScanNo AndAlso nScanIdx < lIdx
            GetScanNoInMultiScan = nNextScanNo
            nNextScanNo = CType(malScan(GetScanNoInMultiScan), clsScanDB).LinkedScanNo
            nScanIdx += 1S
        End While

        Exit Function

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".GetScanNoInMultiScan[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Function
#End Region

#Region "Save distance"
    ''' <summary>
    ''' Copies the distances of every scan in the chain starting at nScanNo into olBuff from index
    ''' 0. The buffer must hold as many entries as IsMultiScan reports, at most 3. Nothing is copied
    ''' when nScanNo is out of range, because lNoOfScan stays 0.
    ''' </summary>
    Public Sub SaveDistance(ByVal nScanNo As Short, ByRef olBuff() As Integer)
        Dim nIdx As Integer
        Dim lNoOfScan As Integer
        Dim nLnkScanNo As Short

        On Error GoTo ErrorHandler
        'Get no of scans in multi scan
        IsMultiScan(nScanNo, lNoOfScan)

        nLnkScanNo = nScanNo
        ' Each step uses the LinkedScanNo property, which gives 0 for an out-of-range index, so a
        ' link past the list continues at scan 0.
        For nIdx = 0 To lNoOfScan - 1
            'Save
            olBuff(nIdx) = Distance(nLnkScanNo)

            'Next scan in the same multi scan
            nLnkScanNo = LinkedScanNo(nLnkScanNo)
        Next

        Exit Sub

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".SaveDistance[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Sub
#End Region

#Region "Restore distance"
    ''' <summary>
    ''' Writes olBuff values back into the chain's distances in the order SaveDistance stored them;
    ''' each write sets mbModified through Distance.
    ''' </summary>
    Public Sub RestoreDistance(ByVal nScanNo As Short, ByRef ilBuff() As Integer)
        Dim nIdx As Integer
        Dim lNoOfScan As Integer
        Dim nLnkScanNo As Short

        On Error GoTo ErrorHandler
        'Get no of scans in multi scan
        IsMultiScan(nScanNo, lNoOfScan)

        nLnkScanNo = nScanNo
        ' The buffer must hold at least lNoOfScan entries or indexing it raises an error that goes
        ' to the handler.
        For nIdx = 0 To lNoOfScan - 1
            'Restore
            Distance(nLnkScanNo) = ilBuff(nIdx)

            'Next scan in the same multi scan
            nLnkScanNo = LinkedScanNo(nLnkScanNo)
        Next

        Exit Sub

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".RestoreDistance[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Sub
#End Region

#Region "Devide distance"
    ''' <summary>
    ''' Sets each chain scan's distance to the buffered value divided by lDevider with integer
    ''' division, which drops the fraction: 1001 and 2 give 500. A divider of 0 raises an error that
    ''' goes to the handler.
    ''' </summary>
    Public Sub DevideDistance(ByVal nScanNo As Short, ByRef ilBuff() As Integer, _
                              ByVal lDevider As Integer)
        Dim nIdx As Integer
        Dim lNoOfScan As Integer
        Dim nLnkScanNo As Short

        On Error GoTo ErrorHandler

        'Get no of scans in multi scan
        IsMultiScan(nScanNo, lNoOfScan)

        nLnkScanNo = nScanNo
        ' The next scan is found with GetScanNoInMultiScan from the starting scan, taking nIdx+1
        ' steps each time, rather than by following the previous scan's link; along one chain both
        ' give the same scan.
        For nIdx = 0 To lNoOfScan - 1
            'Devide & save
            Distance(nLnkScanNo) = ilBuff(nIdx) \ lDevider

            'Next scan in the same multi scan
            nLnkScanNo = GetScanNoInMultiScan(nScanNo, nIdx + 1)
        Next

        Exit Sub

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".DevideDistance[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Sub

#End Region

#Region "Get sensor type order"
    ''' <summary>
    ''' Gives a scan's position among earlier scans of the same exact type. For types OS, PDS, OS,
    ''' OS, scan 3 gives 2. An index past the list gives 0.
    ''' </summary>
    Public Function GetSensorTypeOrder(ByVal nScanNo As Integer) As Integer
        Dim nIdx As Integer
        Dim enmSensorType As enuSensorType

        On Error GoTo ErrorHandler
        GetSensorTypeOrder = 0

        If malScan.Count <= nScanNo Then Exit Function
        enmSensorType = CType(malScan(nScanNo), clsScanDB).SensorType

        For nIdx = 0 To nScanNo - 1
            If CType(malScan(nIdx), clsScanDB).SensorType = enmSensorType Then
                GetSensorTypeOrder += 1
            End If
        Next

        Exit Function

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".GetSensorTypeOrder[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Function
#End Region

#End Region

#Region "Modification of positions of mensuration pos"
#Region "Check if the mensuration pos. is in scan"
    ''' <summary>
    ''' Tells whether the given scan has a channel listing both sensor number nTgGrp and cell number
    ''' nTgMen, and returns that channel's index.
    ''' </summary>
    Public Function CheckIfScanMenGroup(ByVal nScanNo As Short, _
                                        ByVal nTgMen As Short, _
                                        ByVal nTgGrp As Short, _
                                        ByRef nChannelNo As Short) As Boolean
        Dim nSenIdx As Short
        Dim nCellIdx As Short
        Dim nChIdx As Short
        Dim nCellNo As Short
        Dim nSenNo As Short
        Dim objScanDB As clsScanDB

        ' The scan is fetched before the mbValid check, so nScanNo must be a valid index even when
        ' the recipe is invalid.
        objScanDB = CType(malScan(nScanNo), clsScanDB)
        CheckIfScanMenGroup = False
        nChannelNo = 0
        If Not mbValid Then Exit Function
        If NoOfScans <= 0 Then Exit Function

        'Loop by channel
        For nChIdx = 0 To CShort(objScanDB.NoOfChs - 1)
            'Loop by sensor
            For nSenIdx = 0 To CShort(objScanDB.NoOfSensors(nChIdx) - 1)
                nSenNo = objScanDB.SensorNo(nChIdx, nSenIdx)
                ' Cells are searched only in channels whose sensor list contains the target, so
                ' both numbers must sit in the same channel.
                If nSenNo = nTgGrp Then
                    'Loop by cell
                    For nCellIdx = 0 To CShort(objScanDB.NoOfCells(nChIdx) - 1)
                        nCellNo = objScanDB.CellNo(nChIdx, nCellIdx)
                        If nCellNo = nTgMen Then
                            CheckIfScanMenGroup = True
                            nChannelNo = nChIdx

                            'Return value
                            Exit Function
                        End If
                    Next nCellIdx
                End If
            Next nSenIdx
        Next nChIdx

    End Function
#End Region

#Region "Get ScanNo by ADCh & Cell"
    Public Function GetScanNoByADChCell(ByVal nTgCell As Short, ByVal nTgADCh As Short) As Short
        Dim nScanNo As Short
        Dim nChNo As Short

        On Error GoTo ErrorHandler
        ' -1 means no scan in the searched range holds the pair.
        GetScanNoByADChCell = -1S

        ' Checks every scan from the first to the last OS-family scan, including other types
        ' between them, and gives -1 when none matches. With no OS-family scan both bounds are 0,
        ' so only scan 0 is checked; with no scan at all there is none to check.
        If malScan.Count = 0 Then Exit Function
        For nScanNo = FirstOSScanNo() To LastOSScanNo()
            ' The first match wins; the channel index found is not used.
            If CheckIfScanMenGroup(nScanNo, nTgCell, nTgADCh, nChNo) Then
                Return nScanNo
            End If
        Next

        Exit Function

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".GetScanNoByADChCell[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Function
#End Region

#Region "Get 1st ADCh No. by Cell No"
    ''' <summary>
    ''' Finds the first OS-family scan channel listing the cell and returns that channel's first
    ''' stored sensor number. It returns 0 when that channel has no sensors, when nothing matches,
    ''' or on an error.
    ''' </summary>
    Public Function Get1stADChNoByCellNo(ByVal nTgMen As Short) As Short
        Dim nRet As Short
        Dim nChIdx As Short
        Dim nSenIdx As Short
        Dim nCellIdx As Short
        Dim nCellNo As Short
        Dim objScanDB As clsScanDB

        On Error GoTo ErrorHandler
        nRet = 0S
        For Each objScanDB In malScan
            With objScanDB
                Select Case .SensorType
                    ' After AddSensor the first stored sensor is the smallest, since AddSensor
                    ' sorts the list; values read from a file keep their file order.
                    Case enuSensorType.OS, enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                        'Check only OS area
                        'Loop by channel
                        For nChIdx = 0S To CShort(.NoOfChs - 1S)
                            'Loop by cell
                            For nCellIdx = 0S To CShort(.NoOfCells(nChIdx) - 1S)
                                nCellNo = .CellNo(nChIdx, nCellIdx)
                                If nCellNo = nTgMen Then
                                    If 0 < .NoOfSensors(nChIdx) Then
                                        Return .SensorNo(nChIdx, 0S)
                                    Else
                                        ' The first channel found decides the result, so later
                                        ' channels listing the same cell are not checked.
                                        Return nRet
                                    End If
                                End If
                            Next nCellIdx
                        Next nChIdx

                    Case enuSensorType.PDS
                        ' The first PDS scan ends the search with 0, so OS-family scans after it
                        ' are never checked.
                        Return nRet

                    Case Else
                        ' Reached only for type values outside the enum members, which ReadFrom
                        ' can load; it also ends the search.
                        Return nRet
                End Select
            End With
        Next

        'Return value
        Return nRet

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".Get1stADChNoByCellNo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Function
#End Region

#Region "Check if the combination input is valid"
    ''' <summary>
    ''' Searches every OS-family scan for a channel holding both the cell and the sensor number.
    ''' Unlike Get1stADChNoByCellNo it keeps going past PDS scans. nScanNo is written only when a
    ''' match is found.
    ''' </summary>
    Public Function ExistCombination(ByVal nCellNo As Short, _
                                     ByVal nADChNo As Short, _
                                     ByRef nScanNo As Short) As Boolean

        Dim nCh As Short
        Dim i As Integer

        ExistCombination = False

        'Loop by scan
        For i = 0 To malScan.Count - 1
            ' While mbValid is False, SensorType reads as OS, but CheckIfScanMenGroup then returns
            ' False, so the result is False.
            Select Case SensorType(CShort(i))
                Case enuSensorType.OS, enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                    'Check only OS area
                    If CheckIfScanMenGroup(CShort(i), nCellNo, nADChNo, nCh) Then
                        nScanNo = CShort(i)
                        Return True
                    End If
            End Select
        Next i

    End Function
#End Region

#Region "Check if the mensuration pos. is in scan"
    ''' <summary>
    ''' Finds the first OS-family scan and channel listing the cell. On failure nChannelNo is reset
    ''' to 0 while nScanNo keeps the caller's value.
    ''' </summary>
    Public Function CheckIfScanMen(ByVal nTgMen As Short, _
                                   ByRef nScanNo As Short, _
                                   ByRef nChannelNo As Short) As Boolean
        Dim nScanIdx As Short
        Dim nCellIdx As Short
        Dim nChIdx As Short
        Dim nCellNo As Short
        Dim objScanDB As clsScanDB

        CheckIfScanMen = False
        nChannelNo = 0
        If Not mbValid Then Exit Function
        If NoOfScans <= 0 Then Exit Function

        'Loop by scan
        For nScanIdx = 0S To CShort(malScan.Count - 1S)
            'Check if the current sensor type is currently meaningful
            objScanDB = CType(malScan(nScanIdx), clsScanDB)
            With objScanDB
                Select Case .SensorType
                    ' PDS scans are skipped here; CheckIfPDSScanMen covers them.
                    Case enuSensorType.OS, enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                        'Check only OS area
                        'Loop by channel
                        For nChIdx = 0S To CShort(.NoOfChs - 1S)
                            'Loop by cell
                            For nCellIdx = 0S To CShort(.NoOfCells(nChIdx) - 1S)
                                nCellNo = .CellNo(nChIdx, nCellIdx)
                                If nCellNo = nTgMen Then
                                    CheckIfScanMen = True
                                    nScanNo = nScanIdx
                                    nChannelNo = nChIdx

                                    'Return value
                                    Exit Function
                                End If
                            Next nCellIdx
                        Next nChIdx
                End Select
            End With
        Next nScanIdx

    End Function

#End Region

#Region "Get channel no. by scan no."
    ''' <summary>
    ''' Finds the channel holding the cell within one given scan, which must be OS-family; PDS scans
    ''' always give False. nScanNo must be a valid index.
    ''' </summary>
    Public Function GetChNoByScanMen(ByVal nTgMen As Short, ByVal nScanNo As Short, ByRef nChannelNo As Short) As Boolean
        Dim nChIdx As Short
        Dim nCellIdx As Short
        Dim nCellNo As Short
        Dim objScanDB As clsScanDB

        GetChNoByScanMen = False
        nChannelNo = 0
        If Not mbValid Then Exit Function
        If NoOfScans <= 0 Then Exit Function

        'Check if the current sensor type is currently meaningful
        objScanDB = CType(malScan(nScanNo), clsScanDB)
        With objScanDB
            Select Case .SensorType
                Case enuSensorType.OS, enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                    'Check only OS area
                    'Loop by channel
                    For nChIdx = 0S To CShort(.NoOfChs - 1S)
                        'Loop by cell
                        For nCellIdx = 0S To CShort(.NoOfCells(nChIdx) - 1S)
                            nCellNo = .CellNo(nChIdx, nCellIdx)
                            If nCellNo = nTgMen Then
                                GetChNoByScanMen = True
                                nChannelNo = nChIdx

                                'Return value
                                Exit Function
                            End If
                        Next nCellIdx
                    Next nChIdx
            End Select
        End With

    End Function
#End Region

#Region "Check if the mensuration pos. is in scan"
    ''' <summary>
    ''' Fills nSenNos with the distinct sensor numbers of channels listing the cell, sorts them
    ''' ascending and returns their count. Because arrays are reference types, the caller's array
    ''' receives the values, and it must be large enough. The search stops at the first scan that is
    ''' not OS-family.
    ''' </summary>
    Public Function GetSortedSenListByCellNo(ByVal nTgMen As Short, ByVal nSenNos() As Short, ByVal objEnvVars As clsEnvVars) As Integer
        Dim nScanIdx As Integer
        Dim nSenIdx As Integer
        Dim nCellIdx As Integer
        Dim nChIdx As Integer
        Dim nCellNo As Short
        Dim nSenNo As Short
        Dim objScanDB As clsScanDB
        Dim nReadCnt As Integer
        Dim bFound As Boolean
        Dim nReadIdx As Integer
        Dim bEnd As Boolean

        On Error GoTo ErrorHandler
        nReadCnt = 0
        bEnd = False
        'Loop by scan
        For nScanIdx = 0 To malScan.Count - 1
            'Check if the current sensor type is currently meaningful
            objScanDB = CType(malScan(nScanIdx), clsScanDB)
            With objScanDB
                Select Case .SensorType
                    Case enuSensorType.OS, enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                        'Check only OS area
                        'Loop by channel
                        For nChIdx = 0S To CShort(.NoOfChs - 1S)
                            'Loop by cell
                            For nCellIdx = 0S To CShort(.NoOfCells(CShort(nChIdx)) - 1S)
                                nCellNo = .CellNo(CShort(nChIdx), CShort(nCellIdx))
                                ' Example: if scan 0 has sensors 3,1 and scan 1 has sensors 1,5 on
                                ' channels listing the cell, 3, 1 and 5 are gathered and the
                                ' result is 1,3,5 with a count of 3.
                                If nCellNo = nTgMen Then
                                    For nSenIdx = 0S To CShort(.NoOfSensors(CShort(nChIdx)) - 1)
                                        nSenNo = .SensorNo(CShort(nChIdx), CShort(nSenIdx))

                                        'Check if the read sensor nos. have not been read yet
                                        bFound = False
                                        ' Linear check against the values gathered so far keeps
                                        ' each sensor number once.
                                        For nReadIdx = 0 To nReadCnt - 1
                                            If nSenNo = nSenNos(nReadIdx) Then
                                                bFound = True
                                                Exit For
                                            End If
                                        Next nReadIdx

                                        If Not bFound Then
                                            nSenNos(nReadCnt) = nSenNo
                                            nReadCnt += 1
                                        End If
                                    Next
                                    ' Exit Select leaves the whole Select Case, so after the first
                                    ' matching channel of a scan its remaining channels are
                                    ' skipped and the loop moves to the next scan.
                                    Exit Select
                                End If

                            Next nCellIdx
                        Next nChIdx

                    Case enuSensorType.PDS
                        ' The first PDS scan ends the search; later OS-family scans are not read.
                        bEnd = True

                    Case Else
                        bEnd = True

                End Select
            End With

            If bEnd Then Exit For

        Next nScanIdx


        ' Only the first nReadCnt entries are sorted, so the rest of the caller's array keeps its
        ' old contents.
        Array.Sort(nSenNos, 0, nReadCnt)

        'Return value
        Return nReadCnt

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".GetSortedSenListByCellNo[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Function

    Public Function GetSortedSenListByCellNo2(ByVal nTgMen As Short, ByVal nSenNos() As Short, ByVal objEnvVars As clsEnvVars) As Integer
        Dim nRet As Integer

        On Error GoTo ErrorHandler
        ' Forwards the same arguments and returns the same count.
        nRet = GetSortedSenListByCellNo(nTgMen, nSenNos, objEnvVars)

        'Return value
        Return nRet

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".GetSortedSenListByCellNo2[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Function
#End Region

#Region "Check if the pos. input from NG logging screen has been recorded correctly"
    ''' <summary>
    ''' Like CheckIfScanMen but searches only PDS scans; nScanNo keeps the caller's value on
    ''' failure.
    ''' </summary>
    Public Function CheckIfPDSScanMen(ByVal nTgMen As Short, _
                                      ByRef nScanNo As Short, _
                                      ByRef nChannelNo As Short) As Boolean
        Dim nScanIdx As Short
        Dim nCellIdx As Short
        Dim nChIdx As Short
        Dim nCellNo As Short
        Dim objScanDB As clsScanDB

        CheckIfPDSScanMen = False
        nChannelNo = 0
        If Not mbValid Then Exit Function
        If NoOfScans <= 0 Then Exit Function

        'Loop by scan
        For nScanIdx = 0S To CShort(malScan.Count - 1S)
            'Check if the current sensor type is currently meaningful
            objScanDB = CType(malScan(nScanIdx), clsScanDB)
            With objScanDB
                Select Case .SensorType
                    Case enuSensorType.PDS
                        'Loop by channel
                        For nChIdx = 0S To CShort(.NoOfChs - 1S)
                            'Loop by cell
                            For nCellIdx = 0S To CShort(.NoOfCells(nChIdx) - 1S)
                                nCellNo = .CellNo(nChIdx, nCellIdx)
                                If nCellNo = nTgMen Then
                                    CheckIfPDSScanMen = True
                                    nScanNo = nScanIdx
                                    nChannelNo = nChIdx

                                    'Return value
                                    Exit Function
                                End If
                            Next nCellIdx
                        Next nChIdx
                End Select
            End With
        Next nScanIdx

    End Function
#End Region

#Region "Check if the pos. input from NG logging screen has been recorded correctly"
    ''' <summary>
    ''' Finds the first scan and channel listing a sensor number, in scans of every type.
    ''' </summary>
    Public Function CheckIfScanSen(ByVal nTgSen As Short, _
                                    ByRef nScanNo As Short, _
                                    ByRef nChannelNo As Short) As Boolean
        Dim nScanIdx As Short
        Dim nSenIdx As Short
        Dim nChIdx As Short
        Dim nSenNo As Short
        Dim objScanDB As clsScanDB

        CheckIfScanSen = False
        nChannelNo = 0
        If Not mbValid Then Exit Function
        If NoOfScans <= 0 Then Exit Function

        'Loop by scan
        For nScanIdx = 0S To CShort(malScan.Count - 1S)
            'Check if the current sensor type is currently meaningful
            objScanDB = CType(malScan(nScanIdx), clsScanDB)
            With objScanDB
                'Loop by channel
                For nChIdx = 0S To CShort(.NoOfChs - 1S)
                    'Loop by sensor
                    For nSenIdx = 0S To CShort(.NoOfSensors(nChIdx) - 1S)
                        nSenNo = .SensorNo(nChIdx, nSenIdx)
                        If nSenNo = nTgSen Then
                            CheckIfScanSen = True
                            nScanNo = nScanIdx
                            nChannelNo = nChIdx

                            'Return value
                            Exit Function
                        End If
                    Next nSenIdx
                Next nChIdx
            End With
        Next nScanIdx

    End Function
#End Region

#Region "Check if the pos. input from NG logging screen has been recorded correctly"
    ''' <summary>
    ''' Finds the PDS scan holding the cell. With b2ndScan set, the scan after the first match is
    ''' preferred when it also holds the cell, and the first match is the fallback.
    ''' </summary>
    Public Function CheckIfNGPosScanMen(ByVal nTgMen As Short, _
                                        ByRef nScanNo As Short, _
                                        ByRef nChannelNo As Short, _
                                        Optional ByVal b2ndScan As Boolean = False) As Boolean
        Dim nScanIdx As Short
        Dim objScanDB As clsScanDB

        On Error GoTo ErrorHandler
        CheckIfNGPosScanMen = False
        nChannelNo = 0
        If Not mbValid Then Exit Function
        If NoOfScans <= 0 Then Exit Function

        'Loop by scan
        For nScanIdx = 0S To CShort(malScan.Count - 1S)
            'Check if the current sensor type is currently meaningful

            objScanDB = CType(malScan(nScanIdx), clsScanDB)
            ' CheckIfMenInDB matches only PDS scans, so OS-family scans never satisfy this test.
            If CheckIfMenInDB(objScanDB, nTgMen, nChannelNo) Then
                If Not b2ndScan Then
                    'This menseration is a first scan mensuration
                    CheckIfNGPosScanMen = True
                    nScanNo = nScanIdx

                    'Return value
                    Exit Function

                ElseIf nScanIdx + 1 < malScan.Count Then
                    'If is a second scan mensuration
                    If CheckIfMenInDB(CType(malScan(nScanIdx + 1), clsScanDB), _
                                      nTgMen, nChannelNo) Then
                        'Return value
                        CheckIfNGPosScanMen = True
                        ' nChannelNo now holds the channel from the following scan, set by the
                        ' second CheckIfMenInDB call.
                        nScanNo = CShort(nScanIdx + 1)

                        Exit Function
                    End If

                    'Return value
                    CheckIfNGPosScanMen = True
                    ' The failed check on the following scan leaves nChannelNo unchanged, so it
                    ' still names the channel in scan nScanIdx.
                    nScanNo = nScanIdx

                    Exit Function

                Else
                    'If the last scan is on the end of mensuration
                    'Return value
                    CheckIfNGPosScanMen = True
                    ' The match is in the last scan, so there is no following scan to prefer.
                    nScanNo = nScanIdx

                    Exit Function

                End If
            End If
        Next nScanIdx

        Exit Function

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".CheckIfNGPosScanMen[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Function

    ''' <summary>
    ''' Finds the first channel of one scan listing the cell, but only for PDS scans; other types
    ''' give False with nChannelNo unchanged.
    ''' </summary>
    Private Function CheckIfMenInDB(ByRef objScanDB As clsScanDB, _
                                    ByVal nTgMen As Short, _
                                    ByRef nChannelNo As Short) As Boolean
        Dim nCellIdx As Short
        Dim nChIdx As Short
        Dim nCellNo As Short

        On Error GoTo ErrorHandler
        CheckIfMenInDB = False
        With objScanDB
            'Check if the current sensor type is currently meaningful
            If .SensorType = enuSensorType.PDS Then
                'Loop by channel
                For nChIdx = 0S To CShort(.NoOfChs - 1S)
                    'Loop by cell
                    For nCellIdx = 0S To CShort(.NoOfCells(nChIdx) - 1S)
                        nCellNo = .CellNo(nChIdx, nCellIdx)
                        If nCellNo = nTgMen Then
                            CheckIfMenInDB = True
                            nChannelNo = nChIdx

                            'Return value
                            Exit Function
                        End If
                    Next nCellIdx
                Next nChIdx
            End If
        End With

        Exit Function

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".CheckIfMenInDB[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)
    End Function

#End Region

#Region "Delete cell data"
    ''' <summary>
    ''' Removes the cell number from every channel of every OS-family scan; PDS scans keep it.
    ''' mbModified is not changed here.
    ''' </summary>
    Public Sub DelCells(ByVal nTgMen As Short)
        Dim nScanIdx As Short
        Dim objScanDB As clsScanDB

        On Error GoTo ErrorHandler
        If Not mbValid Then Exit Sub
        If NoOfScans <= 0 Then Exit Sub

        'Loop by scan
        For nScanIdx = 0S To CShort(malScan.Count - 1S)
            'Check if the current sensor type is currently meaningful
            objScanDB = CType(malScan(nScanIdx), clsScanDB)
            With objScanDB
                Select Case .SensorType
                    Case enuSensorType.OS, enuSensorType.ELF, enuSensorType.ELFCalib, enuSensorType.ELFCntct
                        'Check only OS area
                        .DelCellRev2(nTgMen)

                End Select

            End With

        Next nScanIdx

        Exit Sub

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".DelCells[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Sub
#End Region

#End Region

#Region "Base clas methods"
    'Constructor
    Public Sub New(ByVal strAppPath As String, ByVal strLogPath As String)
        ' The base constructor runs first, then OnNew creates the scan list.
        MyBase.New(strAppPath, strLogPath)
        OnNew()
    End Sub

    'New instance
    Protected Overrides Sub OnNew()
        On Error GoTo ErrorHandler
        ' 1200 is only the starting capacity; the list still grows beyond it.
        malScan = New ArrayList(1200)
        ' The synchronized wrapper locks each single list call, but steps such as a Count check
        ' followed by indexing are separate calls.
        malScan = ArrayList.Synchronized(malScan)

        Exit Sub

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".OnNew[" & Err.Number & "]" & Err.Description, My.Application.Info.Title, MsgBoxStyle.OkOnly)

    End Sub

    'Dispose class
    Protected Overrides Sub OnDispose()

        On Error GoTo ErrorHandler
        ' The base class is disposed first, then the scan list is emptied.
        MyBase.OnDispose()

        'Dispose Scan sections
        malScan.Clear()

        Exit Sub

ErrorHandler:
        Call clsUtility.MyMsgBox(LogPathAtNew, Me.GetType().ToString & ".OnDispose[" & Err.Number & "]" & Err.Description, "Error", MsgBoxStyle.OkOnly)
    End Sub

#Region "ICloneable members"
    'Clone implementaiton
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        ' The interface method returns the typed Clone, so both routes give the same deep copy.
        Return Clone()
    End Function

    Public Function Clone() As clsScan
        'Return cloned object without session object
        Dim objScan As clsScan
        Dim objScanDB As clsScanDB

        ' MemberwiseClone copies every field as is, so reference fields, including base class
        ' ones, are shared until replaced; only the scan list is replaced below.
        objScan = CType(MemberwiseClone(), clsScan)

        'Deep copy
        objScan.malScan = CType(malScan.Clone(), ArrayList)
        ' Emptying the cloned list keeps the list object but drops the shared scan references
        ' before clones are added.
        objScan.malScan.Clear()
        For Each objScanDB In malScan
            ' Each scan is cloned, so editing the copy's channel data leaves the original
            ' unchanged.
            objScan.malScan.Add(objScanDB.Clone)
        Next

        'Return cloned object
        Return objScan
    End Function

#End Region

#Region "Embeded classes"

    ''' <summary>
    ''' Holds one scan: type, directions, distance, control data, linked scan index and a channel
    ''' array of typChScanDB. Channel-indexed members check the channel index against nNoOfChs and
    ''' return 0 or Nothing, or ignore writes, when it is out of range.
    ''' </summary>
    Public Class clsScanDB
        Implements ICloneable

        Public Property SensorType() As enuSensorType
            Get
                Return enmSensorType
            End Get

            Set(ByVal value As enuSensorType)
                enmSensorType = value
            End Set
        End Property

        Public Property ScanDir() As enuLineDir
            Get
                Return enmScanDir
            End Get

            Set(ByVal value As enuLineDir)
                enmScanDir = value
            End Set
        End Property

        Public Property AxisDir() As enuDir
            Get
                Return enmAxisDir
            End Get

            Set(ByVal value As enuDir)
                enmAxisDir = value
            End Set
        End Property

        Public Property Distance() As Integer
            Get
                Return nDistance
            End Get

            Set(ByVal value As Integer)
                nDistance = value
            End Set
        End Property

        Public Property CtrlData() As Short
            Get
                ' Returns the stored control value.
                Dim nRet As Short

                'Initialization
                nRet = 0

                nRet = nCtrlData

                'Return value
                Return nRet
            End Get

            Set(ByVal value As Short)
                nCtrlData = value
            End Set
        End Property

        Public Property LinkedScanNo() As Short
            Get
                Return nLinkedScanNo
            End Get

            Set(ByVal value As Short)
                nLinkedScanNo = value
            End Set
        End Property

        Public Property NoOfChs() As Short
            Get
                ' Returns the stored channel count, which may be larger than the channel array if
                ' a count of 0 or less was set after a positive one.
                Dim lRet As Short

                'Initialization
                lRet = 0
                lRet = nNoOfChs

                'Return value
                Return lRet
            End Get

            Set(ByVal value As Short)
                ' A positive value reallocates the channel array without preserving it: setting 3
                ' gives channels 0 to 2 with zero rows and no cells or sensors. Zero or less
                ' changes only the count and leaves the array as it was.
                nNoOfChs = value
                If 0 < value Then
                    ReDim udtChScanDB(value - 1S)
                End If
            End Set
        End Property

        'Row No
        Default Public Property RowNo(ByVal nChIdx As Short) As Short

            Get
                ' Channel 0 to NoOfChs-1 only; anything else reads as 0.
                Dim nRet As Short

                'Initialization
                nRet = 0

                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    nRet = udtChScanDB(nChIdx).nRowNo
                End If

                'Return value
                Return nRet
            End Get

            Set(ByVal Value As Short)

                ' Writes to a channel outside the count are ignored without any error.
                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    udtChScanDB(nChIdx).nRowNo = Value
                End If
            End Set

        End Property

        Public Property NoOfCells(ByVal nChIdx As Short) As Short

            Get
                ' The cell count of a channel; 0 for an out-of-range channel.
                Dim nRet As Short

                'Initialization
                nRet = 0

                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    nRet = udtChScanDB(nChIdx).nNoOfCells
                End If

                'Return value
                Return nRet
            End Get

            Set(ByVal value As Short)

                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    udtChScanDB(nChIdx).nNoOfCells = value
                    If 0 < value Then
                        ' ReDim Preserve keeps the first values: cells 4,8,9 set to 2 become 4,8,
                        ' and set to 4 become 4,8,9,0.
                        ReDim Preserve udtChScanDB(nChIdx).nCellNo(value - 1S)
                    Else
                        ' A count of 0 or less drops the array, so Cells returns Nothing and list
                        ' writers skip it.
                        udtChScanDB(nChIdx).nCellNo = Nothing
                    End If
                End If
            End Set
        End Property

        Public Property CellNo(ByVal nChIdx As Short, ByVal nIdx As Short) As Short
            Get
                Dim nRet As Short

                'Initialization
                nRet = 0

                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    With udtChScanDB(nChIdx)
                        ' nIdx is compared only with the count, so a negative nIdx indexes the
                        ' array and raises an error.
                        If .nNoOfCells > nIdx Then
                            nRet = .nCellNo(nIdx)
                        End If
                    End With
                End If

                'Return value
                Return nRet
            End Get

            Set(ByVal Value As Short)
                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    With udtChScanDB(nChIdx)
                        ' Writes at or past the cell count are ignored; raise NoOfCells first to
                        ' make room.
                        If .nNoOfCells > nIdx Then
                            .nCellNo(nIdx) = Value
                        End If
                    End With
                End If
            End Set
        End Property

        Public ReadOnly Property Cells(ByVal nChIdx As Short) As Short()
            Get
                Dim nRet() As Short

                'Initialization
                nRet = Nothing

                ' The channel's array is returned itself, not a copy, so the caller can change the
                ' stored cells through it.
                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    With udtChScanDB(nChIdx)
                        nRet = .nCellNo
                    End With
                End If

                'Return value
                Return nRet
            End Get
        End Property

        Public ReadOnly Property SortedCells(ByVal nChIdx As Short) As Short()
            Get
                Dim nRet() As Short

                'Initialization
                nRet = Nothing

                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    With udtChScanDB(nChIdx)
                        If .nCellNo IsNot Nothing Then
                            ' The copy is sorted so the stored order stays as it was.
                            nRet = CType(.nCellNo.Clone(), Short())
                            Array.Sort(nRet)
                        End If
                    End With
                End If

                'Return value
                Return nRet
            End Get
        End Property

        Public Property NoOfSensors(ByVal nChIdx As Short) As Short
            Get
                Dim nRet As Short

                'Initialization
                nRet = 0

                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    ' The sensor count of a channel; 0 for an out-of-range channel.
                    nRet = udtChScanDB(nChIdx).nNoOfSensors
                End If

                'Return value
                Return nRet
            End Get

            Set(ByVal value As Short)
                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    With udtChScanDB(nChIdx)
                        .nNoOfSensors = value
                        If 0 < value Then
                            ' Keeps existing sensor numbers up to the new length and fills added
                            ' slots with 0; zero or less drops the array.
                            ReDim Preserve .nSensorNo(value - 1S)
                        Else
                            .nSensorNo = Nothing
                        End If
                    End With
                End If
            End Set
        End Property

        Public Property SensorNo(ByVal nChIdx As Short, ByVal nIdx As Short) As Short
            Get
                Dim nRet As Short

                'Initialization
                nRet = 0

                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    With udtChScanDB(nChIdx)
                        ' As with CellNo, only the upper bound of nIdx is checked.
                        If .nNoOfSensors > nIdx Then
                            nRet = .nSensorNo(nIdx)
                        End If
                    End With
                End If

                'Return value
                Return nRet
            End Get

            Set(ByVal Value As Short)
                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    With udtChScanDB(nChIdx)
                        ' Writes at or past the sensor count are ignored.
                        If .nNoOfSensors > nIdx Then
                            .nSensorNo(nIdx) = Value
                        End If
                    End With
                End If
            End Set
        End Property

        Public ReadOnly Property SensorNos(ByVal nChIdx As Short) As Short()
            Get
                Dim nRet() As Short

                'Initialization
                nRet = Nothing

                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    ' The channel's sensor array itself, not a copy; Nothing when the channel has
                    ' no sensors.
                    nRet = udtChScanDB(nChIdx).nSensorNo
                End If

                'Return value
                Return nRet
            End Get
        End Property

        Public ReadOnly Property SortedSensorNos(ByVal nChIdx As Short) As Short()
            Get
                Dim nRet() As Short

                'Initialization
                nRet = Nothing

                If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                    With udtChScanDB(nChIdx)
                        If .nSensorNo IsNot Nothing Then
                            ' The copy is sorted so the stored order stays as it was.
                            nRet = CType(.nSensorNo.Clone(), Short())
                            Array.Sort(nRet)
                        End If
                    End With
                End If

                'Return value
                Return nRet
            End Get
        End Property

        Public ReadOnly Property SensorOrder(ByVal nChIdx As Short, ByVal nADChNo As Short) As Short
            Get
                Dim nIdx As Integer
                Dim nSorted() As Short

                ' No range or Nothing check is made, so the channel must exist and have sensors,
                ' or an error is raised.
                nSorted = CType(udtChScanDB(nChIdx).nSensorNo.Clone, Short())
                Array.Sort(nSorted)
                SensorOrder = -1S
                ' Example: sensors 9,2,5 sort to 2,5,9, so nADChNo 5 gives 1 and 4 gives -1.
                For nIdx = 0 To UBound(nSorted)
                    If nADChNo = nSorted(nIdx) Then
                        SensorOrder = CShort(nIdx)
                        Exit For
                    End If
                Next
            End Get
        End Property

        'Define channel array
        Private udtChScanDB() As typChScanDB

        Private enmScanDir As enuLineDir
        Private enmAxisDir As enuDir
        Private nDistance As Integer
        Private nCtrlData As Short
        Private nNoOfChs As Short
        Private enmSensorType As enuSensorType
        Private nLinkedScanNo As Short

#Region "ICloneable member"
        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            Return Clone()
        End Function
        Public Function Clone() As clsScanDB
            Dim objScanDB As clsScanDB
            Dim nIdx As Integer
            'Return cloned object

            On Error GoTo ErrorHandler
            ' MemberwiseClone copies the scalar fields and the array reference; the array is
            ' replaced below.
            objScanDB = CType(MemberwiseClone(), clsScanDB)

            'Deep copy different object
            'Channel
            If Not udtChScanDB Is Nothing Then
                ' Cloning an array of structures copies each structure, but the cell and sensor
                ' arrays inside them stay shared, so they are cloned one by one next.
                objScanDB.udtChScanDB = CType(udtChScanDB.Clone(), typChScanDB())

                'Deep coping for each channel
                For nIdx = 0 To UBound(objScanDB.udtChScanDB)
                    With objScanDB.udtChScanDB(nIdx)
                        If Not udtChScanDB(nIdx).nCellNo Is Nothing Then
                            .nCellNo = CType(udtChScanDB(nIdx).nCellNo.Clone(), Short())
                        Else
                            .nCellNo = Nothing
                        End If
                        If Not udtChScanDB(nIdx).nSensorNo Is Nothing Then
                            .nSensorNo = CType(udtChScanDB(nIdx).nSensorNo.Clone(), Short())
                        Else
                            .nSensorNo = Nothing
                        End If
                    End With
                Next nIdx

            Else
                objScanDB.udtChScanDB = Nothing
            End If

            'Return value
            Return objScanDB

ErrorHandler:
            ' On an error the message is shown and the partly copied object is still returned.
            MsgBox(Me.GetType().ToString & ".Clone[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
            Return objScanDB
        End Function
#End Region

#Region "Cell no data"
        ''' <summary>
        ''' Appends one cell number and re-sorts the whole list ascending, so the stored order
        ''' becomes sorted even if it was not. Duplicates are kept. Cells 3,7 plus 5 become 3,5,7.
        ''' Returns False only for an out-of-range channel or an error.
        ''' </summary>
        Public Function AddCell(ByVal nChIdx As Short, _
                                ByVal nCellNo As Short) As Boolean
            'Add cell data

            On Error GoTo ErrorHandler
            AddCell = False
            If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then

                With udtChScanDB(nChIdx)
                    If .nNoOfCells <= 0 Then
                        ReDim .nCellNo(0S)
                    Else
                        ' The new upper bound equals the old count, which grows the array by one
                        ' slot for the new value.
                        ReDim Preserve .nCellNo(.nNoOfCells)
                    End If
                    .nNoOfCells += 1S
                    .nCellNo(UBound(.nCellNo)) = nCellNo
                    Array.Sort(.nCellNo)
                End With

                'Return value
                AddCell = True
            End If
            Exit Function

ErrorHandler:
            MsgBox(Me.GetType().ToString & ".AddCell[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)

        End Function

        Public Function DelCell(ByVal nChIdx As Short, _
                                ByVal nCellNo As Short) As Boolean
            'Delete a cell data
            Dim nIdx As Integer
            Dim nNoOfCells As Integer
            Dim nCells() As Short

            On Error GoTo ErrorHandler
            ' Removes every copy of the cell number: 2,5,5,8 minus 5 becomes 2,8. Returns True
            ' even when nothing matched, and False when the channel is out of range or already
            ' empty.
            DelCell = False
            If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                With udtChScanDB(nChIdx)
                    If .nNoOfCells <= 0 Then Exit Function
                    ReDim nCells(.nNoOfCells - 1)
                    nNoOfCells = 0

                    For nIdx = 0 To .nNoOfCells - 1
                        If .nCellNo(nIdx) <> nCellNo Then
                            nCells(nNoOfCells) = .nCellNo(nIdx)
                            nNoOfCells += 1
                        End If
                    Next nIdx

                    .nNoOfCells = CShort(nNoOfCells)
                    ' An emptied channel gets Nothing rather than a zero-length array, matching
                    ' what the NoOfCells setter does for 0.
                    If 0 < nNoOfCells Then
                        ReDim Preserve nCells(nNoOfCells - 1)
                        .nCellNo = nCells
                    Else
                        .nCellNo = Nothing
                    End If
                End With

                'Return value
                DelCell = True
            End If

            Exit Function

ErrorHandler:
            MsgBox(Me.GetType().ToString & ".DelCell[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)

        End Function

        ''' <summary>
        ''' Applies DelCell to every channel of the scan, ignoring each result.
        ''' </summary>
        Public Sub DelCellRev2(ByVal nCellNo As Short)
            'Delete a cell data
            Dim nChIdx As Integer

            On Error GoTo ErrorHandler
            For nChIdx = 0 To nNoOfChs - 1
                DelCell(CShort(nChIdx), nCellNo)
            Next nChIdx
            Exit Sub

ErrorHandler:
            MsgBox(Me.GetType().ToString & ".DelCellRev2[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)
        End Sub
#End Region

#Region "Sensor No. data"
        ''' <summary>
        ''' Appends a sensor number and re-sorts the list ascending, keeping duplicates; sensors 4,9
        ''' plus 6 become 4,6,9.
        ''' </summary>
        Public Function AddSensor(ByVal nChIdx As Short, _
                                  ByVal nSenNo As Short) As Boolean
            'Add Sensor data
            On Error GoTo ErrorHandler
            AddSensor = False
            If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then

                With udtChScanDB(nChIdx)
                    If .nNoOfSensors <= 0 Then
                        ReDim .nSensorNo(0S)
                    Else
                        ' The upper bound equals the old count, adding exactly one slot.
                        ReDim Preserve .nSensorNo(.nNoOfSensors)
                    End If
                    .nNoOfSensors += 1S
                    .nSensorNo(UBound(.nSensorNo)) = nSenNo
                    Array.Sort(.nSensorNo)
                End With

                'Return value
                AddSensor = True
            End If

            Exit Function

ErrorHandler:
            MsgBox(Me.GetType().ToString & ".AddSensor[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)

        End Function

        Public Function DelSensor(ByVal nChIdx As Short, _
                                  ByVal nSenNo As Short) As Boolean
            'Delete Sensor data
            Dim nIdx As Integer
            Dim nNoOfSensors As Integer
            Dim nSensors() As Short

            On Error GoTo ErrorHandler
            ' Removes every copy of the sensor number and returns True even when none matched; an
            ' empty or out-of-range channel gives False.
            DelSensor = False
            If nChIdx >= 0 AndAlso nNoOfChs > nChIdx Then
                With udtChScanDB(nChIdx)
                    If .nNoOfSensors <= 0 Then Exit Function
                    ReDim nSensors(.nNoOfSensors - 1)
                    nNoOfSensors = 0

                    For nIdx = 0 To .nNoOfSensors - 1
                        If .nSensorNo(nIdx) <> nSenNo Then
                            nSensors(nNoOfSensors) = .nSensorNo(nIdx)
                            nNoOfSensors += 1
                        End If
                    Next nIdx

                    .nNoOfSensors = CShort(nNoOfSensors)
                    ' An emptied sensor list becomes Nothing, as the NoOfSensors setter does for
                    ' 0.
                    If 0 < nNoOfSensors Then
                        ReDim Preserve nSensors(nNoOfSensors - 1)
                        .nSensorNo = nSensors
                    Else
                        .nSensorNo = Nothing
                    End If
                End With

                'Return value
                DelSensor = True
            End If

            Exit Function

ErrorHandler:
            MsgBox(Me.GetType().ToString & ".DelSensor[" & Err.Number & "]" & Err.Description, , My.Application.Info.Title)

        End Function
#End Region

    End Class

#End Region

#End Region

End Class
