Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Public Class LigandTracerData

    'Snapshot variables
    <XmlIgnore()> Private snapx(100), snapy(100), cumsnapy(100) As Double 'snapshot for all blocks (if about 21 min per block, then 36 hours total = 100 blocks)
    <XmlIgnore()> Private snapcx(1000), snapcy(1000) As Double 'continuous data (if 1 sec per stop, there can be up to 1000 per block)
    <XmlIgnore()> Private snapN, snapcN As Integer 'count no of datapoints so far
    <XmlIgnore()> Private runProgress As Integer

    <XmlIgnore()> Public StopIfRunning As Boolean = False 'If the instrument is running and a new run is started with this flag on, then the instrument is just stopped.
    <XmlIgnore()> Public ul As UseLog

    'Experiment meta data
    Public myFilename, myComment As String 'Filename and comment
    Public myTimePerStop, myStopsPerRound, myIncubationTime, myRoundsPerBlock, myBlocksPerRun As Integer 'TimePerStop=time at each dish (per round) in milliseconds, StopPerRound=num dish per round
    Public isEquidistant As Boolean 'Does the rotation give constant time between samples (equidistant: True) or not (false)?
    Public myInstrumentId, myUSBcomId, myInstrSWversion As String 'Instrument identification

    'Extraction
    Public myBgstr As String
    Public myKeepstr As String
    Public myPeakstr As String
    Public myExtrstr As String

    'The experimental data itself
    Public blocks() As LigandTracerBlock

    'The isotope halflife is needed when calculating the background and signal since
    'the background signal itself, as measured, must be corrected due to radiation decay.
    Public myLabel As String 'Usually the name of a medical radio isotope (tracer) but can be any string that identifies the measurement.
    Public myHalflife As Double = 1.0E+20 'Half-life of the radio isotope measured (in units of seconds)
    Public myHalflifeT0 As Date = Now 'The timestamp when calibration for the label+instrument type was made (half-life correction can then start from this time)
    Public myNuclide As String = "None"

    Public myProgram As String 'Program name+version
    Public FileTypeVersion As Integer = 1 'Make a one-byte change to indicate a change in file type version (starting with v0.9 files saved by LigandTracer)

    Public Sub New()
        myTimePerStop = 4000
        myStopsPerRound = 10
        myIncubationTime = 0
        myRoundsPerBlock = 20
        isEquidistant = True
        myInstrumentId = "Unknown"
        myBgstr = "Min"
        myKeepstr = "All"
        myPeakstr = "Max"
        myExtrstr = "Filtered avg"
    End Sub

    Public Enum DetectionMode
        Radiation = 1
        Fluorescense = 2
    End Enum
    Public Enum SnapType
        LastBlockAvg = 1
        LastBlockCont = 2
        AllBlocksCont = 3
    End Enum

    Shared Function Open(ByVal filename As String) As LigandTracerData
        Dim rVal As New LigandTracerData, fs As FileStream = Nothing, failed As Boolean
        Try
            If filename.EndsWith("ltr") Then
                rVal = openCryptoXml_095(filename, fs)
            Else
                rVal = openXml_095(filename, fs)
            End If
        Catch ex As Exception
            If Not fs Is Nothing Then fs.Close()
            failed = True
        End Try
        If failed Then
            failed = False
            Try
                rVal = openxml_09(filename, fs)
            Catch ex As Exception
                If Not fs Is Nothing Then fs.Close()
                failed = True
            End Try
        End If
        If failed Then
            Throw New FileLoadException("Failed to open file " & filename)
        End If
        Return rVal
    End Function

    ''' <summary>
    ''' Opens a chemical life science experiment file (crypto-zipped xml format)
    ''' </summary>
    ''' <param name="FileName">Full path to the file</param>
    ''' <param name="fs">The file stream</param>
    ''' <returns>A chemical life science structure with the data from the file</returns>
    ''' <remarks></remarks>
    Private Shared Function openCryptoXml_095(ByVal FileName As String, ByRef fs As System.IO.FileStream) As LigandTracerData
        Dim ds As LigandTracerData
        Dim xmlformatter As New XmlSerializer(GetType(LigandTracerData))
        Dim cryptStream As CryptoStream = Nothing
        Try
            fs = New FileStream(FileName, FileMode.Open)
            Dim key(15), iv(15) As Byte
            key = System.Text.Encoding.ASCII.GetBytes("KEY_PLACEHOLDER_") 'Placeholder for the file encryption key
            iv(5) = 1
            Dim cspR As New System.Security.Cryptography.RijndaelManaged
            cspR.IV = iv
            cspR.Key = key
            cryptStream = New System.Security.Cryptography.CryptoStream(fs, cspR.CreateDecryptor, System.Security.Cryptography.CryptoStreamMode.Read)
            ds = DirectCast(xmlformatter.Deserialize(cryptStream), LigandTracerData)
            ds.myFilename = FileName

            Return ds
        Catch ex As Exception
            Throw
        Finally
            If cryptStream IsNot Nothing Then
                cryptStream.Close()
            End If
            If fs IsNot Nothing Then
                fs.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Read a LigandTracer file (uncrypted xml format)
    ''' </summary>
    ''' <param name="FileName">Filename of the file</param>
    ''' <param name="fs">Corresponding filestream</param>
    ''' <returns>A LigandTracer (CHLS) structure with the file data in it</returns>
    ''' <remarks></remarks>
    Private Shared Function openXml_095(ByVal FileName As String, ByRef fs As System.IO.FileStream) As LigandTracerData
        Dim ds As LigandTracerData
        Dim xmlformatter As New XmlSerializer(GetType(LigandTracerData))
        fs = New FileStream(FileName, FileMode.Open)
        ds = DirectCast(xmlformatter.Deserialize(fs), LigandTracerData)
        ds.myFilename = FileName
        fs.Close()
        Return ds
    End Function

    ''' <summary>
    ''' This is a file in version 0.8- or 0.9- format (developmental, data from the 1st serious runs of LigandTracer)
    ''' We try to read header data; Experiment.timeperstop, stopsperround and dataresult.dSensorSignal(data(n)). whereas data(n) is any format...
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <returns></returns>
    Private Shared Function openxml_09(ByVal filename As String, ByRef fs As System.IO.FileStream) As LigandTracerData
        Dim rVal As New LigandTracerData, i, block_array_length As Integer
        Dim noNode As Boolean = False
        Dim equidistant As Boolean
        Dim timePerStop As Integer
        Dim xmlProcessed As Boolean 'True while the xml file can be processed
        Dim nodeName As String = ""
        Dim openFileLog As Integer
        Dim ourBlock As LigandTracerBlock
        fs = New FileStream(filename, FileMode.Open)
        Dim r As New XmlTextReader(fs)
        r.XmlResolver = Nothing

        'Jump over the initialization of the xml file to hit the Node
        i = 0
        Do
            r.Read()
            If r.NodeType = XmlNodeType.Element Then
                nodeName = r.Name 'CBb for 0.8 and RCC for 0.9-beta
                xmlProcessed = True
                Exit Do
            End If
            i += 1
        Loop Until 0 = nodeName.CompareTo("CBb") Or 0 = nodeName.CompareTo("RCC") Or i = 20
        If i = 20 Then
            MsgBox("Cannot read file (#00)", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "LigandTracer IO Functions")
        ElseIf 0 = nodeName.CompareTo("RCC") Then
            noNode = True
        End If

        Do Until Not xmlProcessed
            '####################################################################
            'Read header data until first xml node
            i = 0
            Do
                r.Read()
                If r Is Nothing Then
                    xmlProcessed = False
                Else
                    If r.NodeType = XmlNodeType.Element And 0 = r.Name.CompareTo("node") Then
                        block_array_length = CInt(r.GetAttribute("cnt"))
                        Exit Do
                    End If
                    i += 1
                    If i > 20 Then
                        xmlProcessed = False
                        If openFileLog = 0 Then MsgBox("Cannot read file (#01)", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "LigandTracer IO Functions")
                    End If
                End If
            Loop Until Not xmlProcessed
            openFileLog = 1

            ourBlock = New LigandTracerBlock

            '####################################################################
            'Parse the header data
            Dim headername As String
            Dim veclen As Integer
            Do While r.Read And xmlProcessed
                If r.NodeType = XmlNodeType.Element Then
                    headername = r.Name
                    'Exp. data
                    If headername = "TimeStamp" Then
                        r.Read() 'Read next node which is at the same level of the parsing
                        ourBlock.myTimeStamp = CDate(r.Value)
                    ElseIf headername = "Temperature" Then
                        r.Read() 'Read next node which is at the same level of the parsing
                        ourBlock.myTemperature = CDbl(r.Value)
                    ElseIf headername = "StepTime" Then
                        r.Read() 'Read next node which is at the same level of the parsing
                        timePerStop = CInt(r.Value)
                    ElseIf headername = "IsEquidistant" Then
                        r.Read() 'Read next node which is at the same level of the parsing
                        equidistant = CBool(r.Value)
                    ElseIf headername = "IsIncluded" Then
                        r.Read() 'Read next node which is at the same level of the parsing
                        ourBlock.IsIncluded = CBool(r.Value)
                    ElseIf headername = "myName" Then
                        r.Read() 'Read next node which is at the same level of the parsing
                        ourBlock.myName = CStr(r.Value)
                    ElseIf headername = "myConc" Then
                        r.Read() 'Read next node which is at the same level of the parsing
                        ourBlock.SetConc(CStr(r.Value))
                    ElseIf headername = "veclen" Then
                        r.Read() 'Read next node which is at the same level of the parsing
                        veclen = CInt(r.Value)
                        ourBlock.iNoOfRounds = CInt(veclen / 48) 'Assuming 1 round per 20 min giving 48 rounds per 16 hours
                        Exit Do
                    Else
                        MsgBox("Cannot read file (#02)", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "LigandTracer IO Functions")
                        xmlProcessed = False
                    End If
                End If
            Loop
            'Don't keep track of these variables- assume default values for everything:
            ourBlock.isTempControl = False
            ourBlock.mySetTemp = 25

            'Dimension arrays
            If xmlProcessed Then
                ReDim ourBlock.iDishPosition(veclen - 1)
                ReDim ourBlock.dSensorSignalTime(veclen - 1)
                ReDim ourBlock.dSensorSignalTimestamp(veclen - 1)
                ReDim ourBlock.dSensorSignal(veclen - 1)
            End If

            Dim headerCount As Integer = 0
            Do While r.Read And xmlProcessed
                If r.NodeType = XmlNodeType.Element And r.Name.CompareTo("data") = 0 Then
                    headerCount = CInt(r.GetAttribute("cnt"))
                    Do While r.Read()
                        If r.NodeType = XmlNodeType.Element Then
                            headername = r.Name
                            'Read data, add it to currentblock/ourBlock. This is not really needed, but may be useful later...
                            If headername = "iDP" Then
                                r.Read() 'Read next node which is at the same level of the parsing
                                ourBlock.iDishPosition(headerCount) = CInt(r.Value)
                            ElseIf headername = "dSS" Then
                                r.Read() 'Read next node which is at the same level of the parsing
                                ourBlock.dSensorSignal(headerCount) = CDbl(r.Value)
                            ElseIf headername = "dSST" Then
                                r.Read() 'Read next node which is at the same level of the parsing
                                ourBlock.dSensorSignalTime(headerCount) = CDbl(r.Value)
                            ElseIf headername = "dSSTS" Then
                                r.Read() 'Read next node which is at the same level of the parsing
                                ourBlock.dSensorSignalTimestamp(headerCount) = CDate(r.Value)
                                Exit Do
                            Else
                                MsgBox("Cannot read file (#03)", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "LigandTracer IO Functions")
                                fs.Close()
                                Throw New XmlException("Cannot read file (#03)")
                            End If
                        End If
                    Loop
                    If noNode Then 'This is the new xml format, Ver 0.9-.
                        ourBlock.dSensorSignalTime(headerCount) = CDbl(timePerStop) / 1000.0
                    End If
                    If headerCount >= veclen - 1 Then Exit Do
                End If
            Loop
            If xmlProcessed Then
                ourBlock.iNss = ourBlock.dSensorSignal.Length
                If rVal.blocks Is Nothing Then
                    ReDim rVal.blocks(0)
                    rVal.blocks(0) = ourBlock
                Else
                    block_array_length = rVal.blocks.Length
                    ReDim Preserve rVal.blocks(block_array_length)
                    rVal.blocks(block_array_length) = ourBlock
                End If
            End If
            If r.EOF Then Exit Do
        Loop
        fs.Close()

        'Clean up at the end, might be some extra blocks created for nothing by the buggy application (0.8)
        Dim maxDish As Integer

        Dim len2 As Integer = 0
        For i = rVal.blocks.Length - 1 To 0 Step -1
            If rVal.blocks(i) Is Nothing Then
                len2 = i
            Else
                Exit For
            End If
        Next i
        If len2 > 0 Then
            ReDim Preserve rVal.blocks(len2 - 1)
        End If

        len2 = 0
        maxDish = 0
        For i = 0 To rVal.blocks(0).iDishPosition.Length - 1
            If rVal.blocks(0).iDishPosition(i) = 0 Then
                len2 += 1 'This is the only way to estimate no of rounds per block (in the old 0.8 format, later versions are obviously easier)
            End If
            maxDish = Math.Max(maxDish, rVal.blocks(0).iDishPosition(i))
        Next

        rVal.isEquidistant = equidistant

        'Set experimental parameters:
        rVal.myBgstr = "Min"
        rVal.myExtrstr = "Filtered avg"
        rVal.myHalflife = 1.0E+20
        rVal.myHalflifeT0 = rVal.blocks(0).myTimeStamp
        rVal.myIncubationTime = 0
        rVal.myKeepstr = "All"
        rVal.myPeakstr = "Max"

        rVal.myBlocksPerRun = 10
        rVal.myRoundsPerBlock = len2
        rVal.myStopsPerRound = maxDish + 1
        rVal.myTimePerStop = timePerStop

        'Set file name and scan name:
        rVal.myFilename = filename
        If noNode Then
            rVal.myInstrumentId = "777777"
        Else
            rVal.myInstrumentId = "888888"
        End If

        Return rVal 'All files ok (0.8-, early 0.9-)
    End Function

    Public Sub Dispose()
        GC.SuppressFinalize(Me)
    End Sub

    Public Function getSignal(ByVal n As Integer) As Double
        Dim peak As Double, background As Double
        peak = getPeak(n)
        background = getBackground(n)
        Return peak - background
    End Function

    Public Function getSignal(ByVal block As LigandTracerBlock, ByVal halflife As Double) As Double
        Dim peak As Double, background As Double

        peak = getPeak(block, halflife)
        background = getBackground(block, halflife)
        Return peak - background
    End Function

    Public Function getBackground(ByVal n As Integer) As Double
        If myBgstr = "None" Then
            Return 0
        End If
        Dim res As Double, i, idx As Integer
        Dim blockdata(myStopsPerRound - 1) As Double
        getBlockData(n, blockdata)
        If 0 = myBgstr.CompareTo("Min") Then
            res = 1.0E+20
            For i = 0 To myStopsPerRound - 1
                'With sensitiveArea we cannot guarantee that all data when the instument is colding down stops in the background mode
                If 0 <= blockdata(i) Then
                    res = Math.Min(res, blockdata(i))
                End If
            Next
        ElseIf 0 = myBgstr.CompareTo("0+1+2+11") Then
            res = (blockdata(0) + blockdata(1) + blockdata(10) + blockdata(11)) / 4
        ElseIf 0 = myBgstr.CompareTo("0+1+5") Then
            res = (blockdata(0) + blockdata(1) + blockdata(5)) / 3
        ElseIf 0 = myBgstr.CompareTo("0+1") Then
            res = (blockdata(0) + blockdata(1)) / 2
        Else
            idx = CInt(myBgstr)
            idx = Math.Min(idx, blockdata.Length - 1)
            res = blockdata(idx)
        End If
        Return res
    End Function

    Public Function getBackground(ByVal block As LigandTracerBlock, ByVal halflife As Double) As Double
        If myBgstr = "None" Then
            Return 0
        End If
        Dim res As Double, i, idx As Integer
        Dim blockdata(myStopsPerRound - 1) As Double
        getBlockData(block, blockdata, halflife)
        If 0 = myBgstr.CompareTo("Min") Then
            res = 1.0E+20
            For i = 0 To myStopsPerRound - 1
                'With sensitiveArea we cannot guarantee that all data when the instument is colding down stops in the background mode
                If 0 <= blockdata(i) Then
                    res = Math.Min(res, blockdata(i))
                End If
            Next
        ElseIf 0 = myBgstr.CompareTo("0+1+2+11") Then
            res = (blockdata(0) + blockdata(1) + blockdata(10) + blockdata(11)) / 4
        ElseIf 0 = myBgstr.CompareTo("0+1+5") Then
            res = (blockdata(0) + blockdata(1) + blockdata(5)) / 3
        ElseIf 0 = myBgstr.CompareTo("0+1") Then
            res = (blockdata(0) + blockdata(1)) / 2
        Else
            idx = CInt(myBgstr)
            idx = Math.Min(idx, blockdata.Length - 1)
            res = blockdata(idx)
        End If
        Return res
    End Function

    Public Function getPeak(ByVal n As Integer) As Double
        Return getPeak(myPeakstr, n)
    End Function

    Public Function getPeak(ByVal newPeakStr As String, ByVal n As Integer) As Double
        Dim res As Double, i, idx As Integer
        Dim data(myStopsPerRound - 1) As Double
        getBlockData(n, data)
        If 0 = newPeakStr.CompareTo("Max") Then
            res = -1
            For i = 0 To myStopsPerRound - 1
                res = Math.Max(res, data(i))
            Next
        ElseIf 0 = newPeakStr.CompareTo("Min") Then
            res = 1.0E+20
            For i = 0 To myStopsPerRound - 1
                'With sensitiveArea we cannot guarantee that all data when the instument is colding down stops in the background mode
                If 0 <= data(i) Then
                    res = Math.Min(res, data(i))
                End If
            Next
        ElseIf 0 = newPeakStr.CompareTo("5+6+7+8") Then
            res = (data(5) + data(6) + data(7) + data(8)) / 4
        ElseIf 0 = newPeakStr.CompareTo("2+3+4") Then
            res = (data(2) + data(3) + data(4)) / 3
        ElseIf 0 = newPeakStr.CompareTo("3+4") Then
            res = (data(3) + data(4)) / 2
        Else
            idx = CInt(newPeakStr)
            idx = Math.Min(idx, data.Length - 1)
            res = data(idx)
        End If
        Return res
    End Function

    Public Function getPeak(ByVal block As LigandTracerBlock, ByVal halflife As Double) As Double
        Dim res As Double, i, idx As Integer
        Dim data(myStopsPerRound - 1) As Double

        getBlockData(block, data, halflife)

        If 0 = myPeakstr.CompareTo("Max") Then
            res = -1
            For i = 0 To myStopsPerRound - 1
                res = Math.Max(res, data(i))
            Next
        ElseIf 0 = myPeakstr.CompareTo("Min") Then
            res = 1.0E+20
            For i = 0 To myStopsPerRound - 1
                'With sensitiveArea we cannot guarantee that all data when the instument is colding down stops in the background mode
                If 0 <= data(i) Then
                    res = Math.Min(res, data(i))
                End If
            Next
        ElseIf 0 = myPeakstr.CompareTo("5+6+7+8") Then
            res = (data(5) + data(6) + data(7) + data(8)) / 4
        ElseIf 0 = myPeakstr.CompareTo("2+3+4") Then
            res = (data(2) + data(3) + data(4)) / 3
        ElseIf 0 = myPeakstr.CompareTo("3+4") Then
            res = (data(3) + data(4)) / 2
        Else
            idx = CInt(myPeakstr)
            idx = Math.Min(idx, data.Length - 1)
            res = data(idx)
        End If
        Return res
    End Function

    Public Function getPeak(ByVal block As LigandTracerBlock, ByVal peakString As String, ByVal halflife As Double) As Double
        Dim res As Double, i, idx As Integer
        Dim data(myStopsPerRound - 1) As Double

        getBlockData(block, data, halflife)

        If 0 = peakString.CompareTo("Max") Then
            res = -1
            For i = 0 To myStopsPerRound - 1
                res = Math.Max(res, data(i))
            Next
        ElseIf 0 = peakString.CompareTo("Min") Then
            res = 1.0E+20
            For i = 0 To myStopsPerRound - 1
                'With sensitiveArea we cannot guarantee that all data when the instument is colding down stops in the background mode
                If 0 <= data(i) Then
                    res = Math.Min(res, data(i))
                End If
            Next
        ElseIf 0 = peakString.CompareTo("5+6+7+8") Then
            res = (data(5) + data(6) + data(7) + data(8)) / 4
        ElseIf 0 = peakString.CompareTo("2+3+4") Then
            res = (data(2) + data(3) + data(4)) / 3
        ElseIf 0 = peakString.CompareTo("3+4") Then
            res = (data(3) + data(4)) / 2
        Else
            idx = CInt(peakString)
            idx = Math.Min(idx, data.Length - 1)
            res = data(idx)
        End If
        Return res
    End Function

    Public Sub getContData(ByVal n As Integer, ByVal peakstr As String, ByRef times() As Date, ByRef signals() As Double, ByVal halflife As Double)
        Dim i, j, i3, i4, datalen, idx As Integer
        Dim res As Double
        Dim b As LigandTracerBlock = blocks(n)
        myHalflifeT0 = blocks(0).dSensorSignalTimestamp(0) 'Assume that haflife=... can be set _after_ reading the (e.g. Hg-197 calibrated for a specific experiment) file but that this value
        'is not updated when reading another instrument (e.g. different Hg-197 calibration data- but for a different Hg-196 source).
        datalen = b.dSensorSignalTime.Length \ myStopsPerRound
        ReDim signals(datalen - 1)
        ReDim times(datalen - 1)

        Dim signalsperstop(myStopsPerRound - 1) As Double
        i3 = 0
        For i = 0 To datalen - 1
            For j = 0 To myStopsPerRound - 1
                Try
                    signalsperstop(j) = b.dSensorSignal(i3 + j)
                Catch eex As Exception
                    Return
                End Try
            Next
            If 0 = peakstr.CompareTo("Max") Then
                res = -1
                For i4 = 0 To myStopsPerRound - 1
                    res = Math.Max(res, signalsperstop(i4))
                Next
            ElseIf 0 = peakstr.CompareTo("Min") Then
                res = 1.0E+20
                For i4 = 0 To myStopsPerRound - 1
                    'With sensitiveArea we cannot guarantee that all data when the instument is colding down stops in the background mode
                    If 0 <= signalsperstop(i4) Then
                        res = Math.Min(res, signalsperstop(i4))
                    End If
                Next
            ElseIf 0 = peakstr.CompareTo("None") Then
                res = 0
            ElseIf 0 = peakstr.CompareTo("5+6+7+8") Then
                res = (signalsperstop(5) + signalsperstop(6) + signalsperstop(7) + signalsperstop(8)) / 4
            ElseIf 0 = peakstr.CompareTo("2+3+4") Then
                res = (signalsperstop(2) + signalsperstop(3) + signalsperstop(4)) / 3
            ElseIf 0 = peakstr.CompareTo("3+4") Then
                res = (signalsperstop(3) + signalsperstop(4)) / 2
            ElseIf 0 = peakstr.CompareTo("0+1+2+11") Then
                res = (signalsperstop(0) + signalsperstop(1) + signalsperstop(10) + signalsperstop(11)) / 4
            ElseIf 0 = peakstr.CompareTo("0+1+5") Then
                res = (signalsperstop(0) + signalsperstop(1) + signalsperstop(5)) / 3
            ElseIf 0 = peakstr.CompareTo("0+1") Then
                res = (signalsperstop(0) + signalsperstop(1)) / 2
            Else
                idx = CInt(peakstr)
                idx = Math.Min(idx, signalsperstop.Length - 1)
                res = signalsperstop(idx)
            End If

            times(i) = b.dSensorSignalTimestamp(i3)
            signals(i) = res / Math.Pow(2, -(times(i).Subtract(myHalflifeT0).TotalSeconds / halflife))
            i3 += myStopsPerRound
        Next
    End Sub

    Public Sub getContData(ByVal block As LigandTracerBlock, ByVal peakstr As String, ByRef times() As Date, ByRef signals() As Double, ByVal halflife As Double)
        myHalflifeT0 = blocks(0).dSensorSignalTimestamp(0) 'Assume that haflife=... can be set _after_ reading the (e.g. Hg-197 calibrated for a specific experiment) file but that this value
        'is not updated when reading another instrument (e.g. different Hg-197 calibration data- but for a different Hg-196 source).

        Dim i, j, i3, i4, datalen, idx As Integer
        Dim res As Double
        datalen = block.dSensorSignalTime.Length \ myStopsPerRound
        ReDim signals(datalen - 1)
        ReDim times(datalen - 1)

        Dim signalsperstop(myStopsPerRound - 1) As Double
        i3 = 0
        For i = 0 To datalen - 1
            For j = 0 To myStopsPerRound - 1
                Try
                    signalsperstop(j) = block.dSensorSignal(i3 + j)
                Catch eex As Exception
                    Return
                End Try
            Next
            If 0 = peakstr.CompareTo("Max") Then
                res = -1
                For i4 = 0 To myStopsPerRound - 1
                    res = Math.Max(res, signalsperstop(i4))
                Next
            ElseIf 0 = peakstr.CompareTo("Min") Then
                res = 1.0E+20
                For i4 = 0 To myStopsPerRound - 1
                    'With sensitiveArea we cannot guarantee that all data when the instument is colding down stops in the background mode
                    If 0 <= signalsperstop(i4) Then
                        res = Math.Min(res, signalsperstop(i4))
                    End If
                Next
            ElseIf 0 = peakstr.CompareTo("None") Then
                res = 0
            ElseIf 0 = peakstr.CompareTo("5+6+7+8") Then
                res = (signalsperstop(5) + signalsperstop(6) + signalsperstop(7) + signalsperstop(8)) / 4
            ElseIf 0 = peakstr.CompareTo("2+3+4") Then
                res = (signalsperstop(2) + signalsperstop(3) + signalsperstop(4)) / 3
            ElseIf 0 = peakstr.CompareTo("3+4") Then
                res = (signalsperstop(3) + signalsperstop(4)) / 2
            ElseIf 0 = peakstr.CompareTo("0+1+2+11") Then
                res = (signalsperstop(0) + signalsperstop(1) + signalsperstop(10) + signalsperstop(11)) / 4
            ElseIf 0 = peakstr.CompareTo("0+1+5") Then
                res = (signalsperstop(0) + signalsperstop(1) + signalsperstop(5)) / 3
            ElseIf 0 = peakstr.CompareTo("0+1") Then
                res = (signalsperstop(0) + signalsperstop(1)) / 2
            Else
                idx = CInt(peakstr)
                idx = Math.Min(idx, signalsperstop.Length - 1)
                res = signalsperstop(idx)
            End If

            times(i) = block.dSensorSignalTimestamp(i3)
            signals(i) = res / Math.Pow(2, -(times(i).Subtract(myHalflifeT0).TotalSeconds / halflife))
            i3 += myStopsPerRound
        Next
    End Sub

    ''' <summary>
    ''' Extract signals (eventually half-life corrected) for each well in a block, into the vector signals
    ''' </summary>
    ''' <param name="block">Block to be extracted</param>
    ''' <param name="signals">Vector with signals</param>
    ''' <param name="halflife">Halflife for exponential correction</param>
    ''' <remarks></remarks>
    Private Sub getBlockData(ByVal block As LigandTracerBlock, ByRef signals() As Double, ByVal halflife As Double)
        myHalflifeT0 = blocks(0).dSensorSignalTimestamp(0) 'Assume that haflife=... can be set _after_ reading the (e.g. Hg-197 calibrated for a specific experiment) file but that this value
        'is not updated when reading another instrument (e.g. different Hg-197 calibration data- but for a different Hg-196 source).
        ReDim signals(myStopsPerRound - 1)
        Dim i, i1, i2 As Integer
        Dim hasData As Boolean
        Dim dpCount(myStopsPerRound - 1) As Integer
        Dim keepstr As String = myKeepstr
        If block.iNss < 4 Then keepstr = "All"
        Select Case keepstr
            Case "All"
                i1 = 0
                i2 = block.iNss - 1
            Case "First50%"
                i1 = 0
                i2 = CInt(Math.Round(0.5 * (block.iNss - 1)))
            Case "Mid50%"
                i1 = CInt(Math.Round(0.25 * (block.iNss - 1)))
                i2 = CInt(Math.Round(0.75 * (block.iNss - 1)))
            Case "Last50%"
                i1 = CInt(Math.Round(0.5 * (block.iNss - 1)))
                i2 = block.iNss - 1
        End Select

        If myExtrstr = "Average" Then
            For i = i1 To i2
                signals(block.iDishPosition(i)) += block.dSensorSignal(i) / Math.Pow(2, -(block.dSensorSignalTimestamp(i).Subtract(myHalflifeT0).TotalSeconds / halflife))
                dpCount(block.iDishPosition(i)) += 1 'No of samples per dish
            Next
            For i = 0 To myStopsPerRound - 1
                If dpCount(i) > 0 Then
                    signals(i) = signals(i) / dpCount(i)
                Else
                    signals(i) = -1
                End If
            Next
        ElseIf myExtrstr = "Median" Then
            Dim t2() As Double
            For p As Integer = 0 To myStopsPerRound - 1
                ReDim t2(0)
                hasData = True
                For i = i1 To i2
                    If block.iDishPosition(i) = p Then
                        If hasData Then
                            hasData = False
                        Else
                            ReDim Preserve t2(t2.Length)
                        End If
                        t2(t2.Length - 1) = block.dSensorSignal(i) / Math.Pow(2, -(block.dSensorSignalTimestamp(i).Subtract(myHalflifeT0).TotalSeconds / halflife))
                    End If
                Next
                If t2.Length > 0 Then
                    Array.Sort(t2)
                    If Math.Abs(t2.Length * 0.5 - Math.Round(t2.Length * 0.5)) < 0.01 Then
                        signals(p) = 0.5 * (t2(CInt(Math.Floor(0.5 * t2.Length))) + t2(CInt(Math.Floor(0.5 * t2.Length - 1))))
                    Else
                        signals(p) = t2(CInt(Math.Floor(0.5 * t2.Length)))
                    End If
                Else
                    signals(p) = 0
                End If
            Next
        ElseIf myExtrstr = "Filtered avg" Then
            Dim t2() As Double
            For p As Integer = 0 To myStopsPerRound - 1
                ReDim t2(0)
                hasData = True
                For i = i1 To i2
                    If block.iDishPosition(i) = p Then
                        If hasData Then
                            hasData = False
                        Else
                            ReDim Preserve t2(t2.Length)
                        End If
                        t2(t2.Length - 1) = block.dSensorSignal(i) / Math.Pow(2, -(block.dSensorSignalTimestamp(i).Subtract(myHalflifeT0).TotalSeconds / halflife))
                    End If
                Next
                If t2.Length > 0 Then
                    Array.Sort(t2)
                    If t2.Length > 2 Then
                        For i = 1 To t2.Length - 2
                            signals(p) += t2(i)
                        Next
                        signals(p) = signals(p) / (t2.Length - 2)
                    Else
                        signals(p) = t2(0)
                    End If
                Else
                    signals(p) = 0
                End If
            Next
        Else
            MsgBox("Unknown data extraction method", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "LigandTracer IO Functions")
        End If
    End Sub

    ''' <summary>
    ''' Extract signals for each well in a block into the vector signals
    ''' </summary>
    ''' <param name="n">Index to this block in the blocks array</param>
    ''' <param name="signals">Vector with signals</param>
    ''' <remarks></remarks>
    Private Sub getBlockData(ByVal n As Integer, ByRef signals() As Double)
        Dim i, i1, i2 As Integer
        Dim hasData As Boolean
        Dim block As LigandTracerBlock = blocks(n)
        myHalflifeT0 = blocks(0).dSensorSignalTimestamp(0) 'Assume that haflife=... can be set _after_ reading the (e.g. Hg-197 calibrated for a specific experiment) file but that this value
        'is not updated when reading another instrument (e.g. different Hg-197 calibration data- but for a different Hg-196 source).
        ReDim signals(myStopsPerRound - 1) 'E.g. 10 wells
        Dim dpCount(myStopsPerRound - 1) As Integer
        Dim keepstr As String = myKeepstr
        If block.iNss < 4 Then keepstr = "All"
        Select Case keepstr
            Case "All"
                i1 = 0
                i2 = block.iNss - 1
            Case "First50%"
                i1 = 0
                i2 = CInt(Math.Round(0.5 * (block.iNss - 1)))
            Case "Mid50%"
                i1 = CInt(Math.Round(0.25 * (block.iNss - 1)))
                i2 = CInt(Math.Round(0.75 * (block.iNss - 1)))
            Case "Last50%"
                i1 = CInt(Math.Round(0.5 * (block.iNss - 1)))
                i2 = block.iNss - 1
        End Select

        If myExtrstr = "Average" Then
            For i = i1 To i2
                signals(block.iDishPosition(i)) += block.dSensorSignal(i) / Math.Pow(2, -(block.dSensorSignalTimestamp(i).Subtract(myHalflifeT0).TotalSeconds / myHalflife))
                dpCount(block.iDishPosition(i)) += 1 'No of samples per dish
            Next
            For i = 0 To myStopsPerRound - 1
                If dpCount(i) > 0 Then
                    signals(i) = signals(i) / dpCount(i)
                Else
                    signals(i) = -1
                End If
            Next
        ElseIf myExtrstr = "Median" Then
            Dim t2() As Double
            For p As Integer = 0 To myStopsPerRound - 1
                ReDim t2(0)
                hasData = True
                For i = i1 To i2
                    If block.iDishPosition(i) = p Then
                        If hasData Then
                            hasData = False
                        Else
                            ReDim Preserve t2(t2.Length)
                        End If
                        t2(t2.Length - 1) = block.dSensorSignal(i) / Math.Pow(2, -(block.dSensorSignalTimestamp(i).Subtract(myHalflifeT0).TotalSeconds / myHalflife))
                    End If
                Next
                If t2.Length > 0 Then
                    Array.Sort(t2)
                    If Math.Abs(t2.Length * 0.5 - Math.Round(t2.Length * 0.5)) < 0.01 Then
                        signals(p) = 0.5 * (t2(CInt(Math.Floor(0.5 * t2.Length))) + t2(CInt(Math.Floor(0.5 * t2.Length - 1))))
                    Else
                        signals(p) = t2(CInt(Math.Floor(0.5 * t2.Length)))
                    End If
                Else
                    signals(p) = 0
                End If
            Next
        ElseIf myExtrstr = "Filtered avg" Then
            Dim t2() As Double
            For p As Integer = 0 To myStopsPerRound - 1
                ReDim t2(0)
                hasData = True
                For i = i1 To i2
                    If block.iDishPosition(i) = p Then
                        If hasData Then
                            hasData = False
                        Else
                            ReDim Preserve t2(t2.Length)
                        End If
                        t2(t2.Length - 1) = block.dSensorSignal(i) / Math.Pow(2, -(block.dSensorSignalTimestamp(i).Subtract(myHalflifeT0).TotalSeconds / myHalflife))
                    End If
                Next
                If t2.Length > 0 Then
                    Array.Sort(t2)
                    If t2.Length > 2 Then
                        For i = 1 To t2.Length - 2
                            signals(p) += t2(i)
                        Next
                        signals(p) = signals(p) / (t2.Length - 2)
                    Else
                        signals(p) = t2(0)
                    End If
                Else
                    signals(p) = 0
                End If
            Next
        Else
            MsgBox("Unknown data extraction method", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "LigandTracer IO Functions")
        End If
    End Sub

End Class
