Imports System.Console
Imports System.Threading
Imports HSDAQNet
Imports HSDAQNet.HSIO				'Namespace for subVI high level analog
Imports HSDAQNet.ErrHandling		'Namespace for Error handling function
Imports HSDAQNet.Config			'Namespace for Gain/Offset Table
Imports HSDAQNet.Sys				'Namespace for Device create and get info function
Imports HSDAQNet.IO			'Namespace for digital usage

Module Module1
	Public Function IsIP(ByVal ip As String) As Boolean
		Return System.Text.RegularExpressions.Regex.IsMatch(ip, "^((2[0-4]\d|25[0-5]|[01]?\d\d?)\.){3}(2[0-4]\d|25[0-5]|[01]?\d\d?)$")
	End Function
	Sub Main()
		'To enable Analog multi device to do sync. analog start
		'Set "USE_MultiDevice_DataStart" True in vbp file
		'Demo.exe
		'   |- S/W code
		'ETiXXXX.dll ET7000.dll 
		'      |           |-
		'      | 		R8000.dll
		'      |  		  |- Kernel_R8000.sys
		'      |  		  |- R8000_Ain.dll 
		'      |_ 		R9000.dll
		'                         |-Kernel_R9000.sys

		Dim bSts As Boolean
		Dim uiBufferPointer As UInt16
		Dim wTmpGain As UInt16
		Dim iTmpOffset As Int16
		Dim bIsContinue As Int16
		Dim bQuit As Boolean, bIpCorrect As Boolean, bStop As Boolean
		Dim iTotalCntRead As UInt32
		Dim Res As UInt32
		Dim wGainTbl(7) As UInt16
		Dim iOffsetTbl(7) As Int16
		Dim iAiChCount As Int16
		Dim iAiGain As Int16
		Dim dwSampleRate As Integer
		Dim dwTargetCnt As UInt32
		Dim iTrigMode As Int16
		Dim iTrigSrc As Int16
		Dim hDevice As IntPtr
		Dim kpKeyInfo As ConsoleKeyInfo
		Dim dwBufPointer As UInt32

		'Step 1. Create Device Module and Specify Each RService Device GigE Address.
		'R7000 default IP (127.0.0.1)  {Local PC}
		'R8000/R9000(127.0.0.1) {Local PC}
		'R8000/R9000 default Factory IP (192.168.1.100)
		Dim IpAddress As String = ""
		bQuit = False
		bStop = False
		bIpCorrect = True
		While bQuit = 0
			WriteLine("Please Enter IP!!")
			IpAddress = ReadLine()
			bIpCorrect = IsIP(IpAddress) 'IP check Is IP format =True or False
			If bIpCorrect = False Then	'IP is wrong
				WriteLine("Please enter the correct IP")
			Else
				bQuit = True	'IP corrent
				Thread.Sleep(100)
			End If
		End While

		hDevice = HS_Device_Create(IpAddress)

		WriteLine("HSDAQ SDK Ver= " & GetSDKVersion().ToString())
		WriteLine("ET7H16 Firmware Ver= " & GetFirmwareVersion(hDevice).ToString())

		'Calling ET-xxxx Dyna-Link Functions ==>Start form this line.

		iAiChCount = 8
		iAiGain = 0
		iTrigMode = 0
		iTrigSrc = 0
		bIsContinue = 0
		dwSampleRate = 1000
		dwTargetCnt = 0

		bSts = HS_SetAIScanParam(hDevice, iAiChCount, iAiGain, iTrigMode, dwSampleRate, dwTargetCnt, bIsContinue, _
			iTrigSrc) 'Input Set Analog Scan Parameters 

		HS_GetAIScanParam(hDevice, iAiChCount, iAiGain, iTrigMode, dwSampleRate, _
			dwTargetCnt, bIsContinue, iTrigSrc) 'Output[include input]
		WriteLine("Ch=" & iAiChCount & ",Gain=" & iAiGain & ",TrigMode=" & iTrigMode & ",sampleRate=" & dwSampleRate & ",targetCnt=" & dwTargetCnt)

		For iLoop As Integer = 0 To 7
			'Optional Step 1.1
			'Get Each Channel Gain  & Offset calibration value form Firmware
			HS_ReadGainOffset(hDevice, iLoop, iAiGain, wTmpGain, iTmpOffset)
			wGainTbl(iLoop) = wTmpGain
			iOffsetTbl(iLoop) = iTmpOffset
			WriteLine("[ch" & iLoop & "]Gain = " & wTmpGain & " , Offset = " & iTmpOffset)
		Next
		' bSts still holds the result of HS_SetAIScanParam, because the gain reads above do not
		' assign it, so the table prints even when setup failed.
		If bSts = 0 Then
			Res = GetLastError()
			WriteLine("Error code1 0x" + Res.ToString("x8"))
			HS_Device_Release(hDevice)
		Else
			'---------------------------------------------------------------------------
			'Step 3. Start Continue Analog Input Procedure
			'---------------------------------------------------------------------------
			bSts = HS_StartAIScan(hDevice)		'Input One Parameter only
			' A failed start is reported, and the polling loop below is skipped.
			If bSts = 0 Then
				Res = GetLastError()
				WriteLine("Error code2 0x" + Res.ToString("x8"))
				bStop = True
			End If
			WriteLine("Press 'Q' to stop capturing data")
			While (bStop = 0)
				bSts = HS_GetAIBufferStatus(hDevice, uiBufferPointer, dwBufPointer)
				' vbCr moves the cursor back so each new count overwrites the last one on the same
				' line.
				Write("{0}" & vbCr, dwBufPointer)
				If bSts = 0 Then
					Res = GetLastError()
					WriteLine("Error code3 0x" + Res.ToString("x8"))
				ElseIf (uiBufferPointer > 2) And (uiBufferPointer And &H8) Then
					WriteLine("BufferStatus Error<" & uiBufferPointer & ">," & dwBufPointer)
					Exit While
				End If
				If System.Console.KeyAvailable Then
					kpKeyInfo = System.Console.ReadKey(True)
					If kpKeyInfo.Key = ConsoleKey.Q Then
						Exit While
					End If
				End If

			End While

			'Step 4. Read Analog Input Buffer From a Buffer to another Buffer in (User Define)
			'         Analog input Buffer Size Calculation:
			'         (One Secend Data)/(One Channel Data) = (Target scan count) / (Scan count Counter) 
			'         (Number Of Samples ) = (Target scan count) * ((Channel Count)+1)

			Dim Dyn_Buffer(((dwBufPointer * 16) - 1)) As Single	 'Param[3]array size
			' Dyn_Buffer holds dwBufPointer * 16 Singles, so a count of 500 gives 8000 elements.
			iTotalCntRead = HS_GetAIBuffer(hDevice, Dyn_Buffer, dwBufPointer) 'Input Three parmeters ;Output Two values

			' The scan is stopped before the device is released, and hDevice must not be used
			' after the release.
			HS_StopAIScan(hDevice)
			HS_Device_Release(hDevice)

			'Free resources
			WriteLine(vbCrLf & "AP total read = " & iTotalCntRead & vbCrLf)
		End If

		WriteLine("Press 'Q' to quit program")
		' Keeps the console open until Q is pressed.
		Do
			kpKeyInfo = System.Console.ReadKey(True)
		Loop Until kpKeyInfo.Key = ConsoleKey.Q
	End Sub

End Module
