' Asks for a device IP, sets up an analog-input scan on an HSDAQNet device, logs that scan to
' files in the working directory, then reopens every log file found there and prints its settings,
' file info and first samples. Everything runs in one pass through Main. IsIP gates device
' creation, a polling loop waits for the scan to finish, and the logger is stopped and the device
' released before any file is read. fpAIFilePath and nFileType are passed both to the logger and
' to the file search, so both stages use the same folder and file type.
Imports System.IO
Imports System.Threading
Imports System.Text.RegularExpressions

Imports HSDAQNet

Module Module1

    Sub Main()
        Dim strIP As String = ""
        Dim bRet As Boolean
        Dim bIpEntered As Boolean = False
        Dim bStopScan As Boolean = False
        Dim bIpValid As Boolean = False
        Dim nCh As Int16
        Dim nRng As Int16
        Dim nTrigMode As Int16
        Dim nThrldVal As Int16

        Dim nSampleRate As Int32
        Dim nTargetCnt As UInt32
        Dim uTotalSamples As UInt32 = 0
        Dim uPauseAddr As UInt32 = 0
        Dim fpAIFilePath As String
        Dim hFile As IntPtr
        Dim nConfigCh As Int16
        Dim nConfigGain As Int16
        Dim nConfigTriggerMode As Int16
        Dim nConfigSampleRate As Int32
        Dim nConfigScanCount As Int16
        Dim nConfigDataTransMethod As Int16
        Dim fAiDataArray As [Single]()
        Dim J As Integer
        Dim sFileName As String
        Dim nTotalFileNum As Integer
        Dim nFileIndex As Integer
        Dim nFileType As Integer
        Dim sFileSampleTime As String
        Dim sFileStartTime As String
        Dim keyInfo As ConsoleKeyInfo
        Dim hDevice As IntPtr

        ' The logger writes into this folder and the later search reads from it, so both stages
        ' see the same files.
        fpAIFilePath = Directory.GetCurrentDirectory()
        nFileType = 1
        nTotalFileNum = 1

        ' The only way out is a string that IsIP accepts; anything else prints a hint and prompts
        ' again.
        While bIpEntered = False
            Console.WriteLine("Please Enter IP!!")
            strIP = Console.ReadLine()
            bIpValid = IsIP(strIP)

            If bIpValid = True Then
                bIpEntered = True
                Thread.Sleep(100)
            Else

                Console.WriteLine("Please enter the correct IP")

            End If

        End While

        ' Every device call below takes this handle, and both branches of the scan setup release
        ' it.
        hDevice = Sys.HS_Device_Create(strIP)

        Console.WriteLine("Module Name= " + Sys.HS_GetModelName(hDevice).ToString())
        Console.WriteLine("HSDAQ Ver= " + Sys.GetSDKVersion().ToString())
        Console.WriteLine("HSDAQNet Ver= " + Sys.GetHSDAQNetVersion().ToString())
        Console.WriteLine("Firmware Ver= " + Sys.GetFirmwareVersion(hDevice).ToString())

        nCh = 4
        nRng = 0 ' ┼xąiRanges                         16 bits Dev                       24 bits Dev
        ' 0 = ▒10V(19.07uV/bit)       ▒365.2mV (5.588 ¦ĚV/bit)
        ' 1 = 0~20V(305.2uV/bit)      0~1.46V  (22.35 ¦ĚV/bit)
        ' 2 = ▒5V  (9.155uV/bit)      ▒182.6mV (2.794 ¦ĚV/bit)
        ' 3 = 0~10V(152.6 uV/bit)     0~728.7mV(11.18 ¦ĚV/bit)

        nTrigMode = 0
        nSampleRate = 16000
        nTargetCnt = 4000
        nThrldVal = 0
        nConfigDataTransMethod = 0

        ' d. AI configuration (aiChParam, gainCode)
        bRet = HSIO.HS_SetAIScanParam(hDevice, nCh, nRng, nTrigMode, nSampleRate, nTargetCnt, nThrldVal, nConfigDataTransMethod)
        ' The read-back receives the same variables that were just sent, so the line printed next,
        ' and the nTargetCnt tested in the polling loop, reflect whatever this call leaves in
        ' them.
        HSIO.HS_GetAIScanParam(hDevice, nCh, nRng, nTrigMode, nSampleRate, nTargetCnt, nThrldVal, nConfigDataTransMethod)
        Console.WriteLine("Ch=" + nCh.ToString + ",Gain=" + nRng.ToString + ",TrigMode=" + nTrigMode.ToString + ",sampleRate=" + nSampleRate.ToString + ",targetCnt=" + nTargetCnt.ToString())
        Console.WriteLine("Press any key to continue.....")

        ' On a failed setup the device is released and logging is skipped, but the log-file search
        ' below still runs.
        If bRet = False Then
            'If AI scan configuration is failed, skip the data logging
            Console.WriteLine("Error code1 0x" + ErrHandling.GetLastError().ToString("x8"))
            Sys.HS_Device_Release(hDevice)
        Else
            bRet = DATALOG.HS_StartLogger(hDevice, fpAIFilePath, nTotalFileNum, nFileType)
            If bRet = False Then
                'StartLogger() is failed, so there is nothing to poll
                Console.WriteLine("Error code2 0x" + ErrHandling.GetLastError().ToString("x8"))
                ' Setting the flag skips the polling loop, while StopLogger and the release after
                ' it still run.
                bStopScan = True
            End If
            ' The only exit is the Exit While below; a failed status call prints its error and
            ' polls again.
            While bStopScan = False
                'Program will call GetTotalSamplingStatus to get "how total samples were read"
                bRet = HSIO.HS_GetTotalSamplingStatus(hDevice, uTotalSamples, uPauseAddr)
                If bRet = False Then
                    'If bRet = False, then get uTotalRead by using GetTotalSamplingStatus() is failed
                    Console.WriteLine("Error code3 0x" + ErrHandling.GetLastError().ToString("x8"))
                Else
                    ' VB's And evaluates both sides. The shift keeps the bits above bit 6, so the
                    ' test needs exactly 1 there. For example, uTotalSamples = 4000 with
                    ' uPauseAddr = &H80 gives 1 and ends the loop, while &H40 gives 0 and &H100
                    ' gives 2, so polling continues.
                    If uTotalSamples >= nTargetCnt And (uPauseAddr >> 7 = 1) Then
                        Console.WriteLine(vbCr + vbLf + "AP total read = " + uTotalSamples.ToString() + vbCr + vbLf)
                        Thread.Sleep(10)
                        Exit While
                    End If
                End If
            End While
            ' The logger is stopped while the handle is still valid, and the device is released
            ' only afterwards.
            DATALOG.HS_StopLogger(hDevice)
            Thread.Sleep(10)
            Sys.HS_Device_Release(hDevice)
        End If

        ' ....  Open each LOG file to get log info.
        nConfigCh = 0
        nConfigGain = 0
        nConfigTriggerMode = 0
        nConfigSampleRate = 0
        nConfigScanCount = 0
        nConfigDataTransMethod = 0

        Console.WriteLine("Waiting for search File .....")
        ' The returned count replaces the 1 that was passed to StartLogger and bounds the index
        ' loop below.
        nTotalFileNum = DATALOG.HS_GetAllLogFiles(fpAIFilePath, nFileType)
        If (nTotalFileNum > 0) Then
            For nFileIndex = 0 To nTotalFileNum - 1
                hFile = DATALOG.HS_LogFile_Open_byIndex(nFileIndex, fpAIFilePath)
                Console.WriteLine(vbCr + vbLf + nFileIndex.ToString() + " ==> " + fpAIFilePath)

                DATALOG.HS_GetLogFile_AIScanConfigInfo(hFile, nConfigCh, nConfigGain, nConfigTriggerMode, nConfigSampleRate, _
                                                        nConfigScanCount, nConfigDataTransMethod)
                Console.WriteLine("Ch= " + nConfigCh.ToString + ",Gain= " + nConfigGain.ToString + ",TriggMode= " + nConfigTriggerMode.ToString + ",SampleRate= " + nConfigSampleRate.ToString + ",DataTransMethod= " + nConfigScanCount.ToString)

                'Get File Info
                Dim nFileType1 As Int32 = 0
                Dim bufferSIZE As UInt32 = 0
                Dim nConfigSampleRate1 As Int32 = 0
                Dim nConfigDataTransMethod1 As Int16 = 0
                Dim uiSampleCount1 As UInt32 = 0
                sFileSampleTime = ""
                sFileStartTime = ""
                sFileName = ""
                DATALOG.HS_GetLogFileInfo(hFile, sFileName, bufferSIZE, nFileType1, nConfigSampleRate1)
                Console.WriteLine("Filesize= " + bufferSIZE.ToString + ",Filetype= " + nFileType1.ToString())

                DATALOG.HS_GetLogFile_AIScanSampleInfo(hFile, uiSampleCount1, sFileSampleTime, sFileStartTime)
                Console.WriteLine("Samplecount= " + uiSampleCount1.ToString() + ",DataTime= " + sFileSampleTime + ",StartTime= " + sFileStartTime)


                ' ReDim takes an upper bound, so the array holds uiSampleCount1 + 1 elements. For
                ' 4000 samples, indices run 0 to 4000.
                ReDim fAiDataArray(uiSampleCount1)

                'AI Data need to 4Column (COL,COL2,COL3,COL4) for 10K
                'AI Data need to 1 Column (COL) for 100K
                'Before Process AI data, need to merge Single array to String array for calculate
                DATALOG.HS_GetLogFile_AIData(hFile, 0, uiSampleCount1, fAiDataArray)

                ' J and j are the same variable, since VB ignores case. The loop prints indices 0
                ' to 39 as ten rows of four, so the last row reads 36 to 39.
                For j = 0 To 39 Step 4
                    Console.WriteLine(fAiDataArray(j).ToString + "," + fAiDataArray(j + 1).ToString + "," + fAiDataArray(j + 2).ToString + "," + fAiDataArray(j + 3).ToString)
                Next

                ' Each file is closed before the next index is opened.
                DATALOG.HS_LogFile_Close(hFile)

            Next
        Else
            Console.WriteLine("No File!!")
        End If
        Console.WriteLine("Press 'Q' to quit program")

        ' ReadKey(True) hides the key and every key other than Q is ignored, so the console stays
        ' open until Q is pressed.
        Do While True
            keyInfo = Console.ReadKey(True)
            If keyInfo.Key = ConsoleKey.Q Then
                Exit Do
            End If
        Loop

    End Sub

    Public Function IsIP(ByVal ip As String) As Boolean
        Return (Regex.IsMatch(ip, "^((2[0-4]\d|25[0-5]|[01]?\d\d?)\.){3}(2[0-4]\d|25[0-5]|[01]?\d\d?)$"))
    End Function

End Module
