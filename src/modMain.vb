''' <summary>
''' Launches programs through coredll.dll process calls, finds the running assembly's folder, and
''' reads and writes a plain key=value settings file. StartProcess fills STARTUPINFO, calls
''' CreateProcess, and closes both returned handles before it returns. ReadProfileString and
''' WriteProfileString share one line format: the trimmed text before the first "=" is the key,
''' matched without regard to case. The writer rebuilds the whole file in memory and overwrites it.
''' AppPath yields a folder ending in a backslash, ready to have a file name appended.
''' </summary>
Public Module modMain
    '--- Process APIs ---
    Public Structure PROCESS_INFORMATION
        Dim hProcess As IntPtr
        Dim hThread As IntPtr
        Dim dwProcessId As Integer
        Dim dwThreadId As Integer
    End Structure

    ''' <summary>
    ''' Passed by reference to CreateProcess. StartProcess fills only cb and wShowWindow; every
    ''' other field stays zero.
    ''' </summary>
    Public Structure STARTUPINFO
        Dim cb As Integer
        Dim lpReserved As IntPtr
        Dim lpDesktop As IntPtr
        Dim lpTitle As IntPtr
        Dim dwX As Integer
        Dim dwY As Integer
        Dim dwXSize As Integer
        Dim dwYSize As Integer
        Dim dwXCountChars As Integer
        Dim dwYCountChars As Integer
        Dim dwFillAttribute As Integer
        Dim dwFlags As Integer
        Dim wShowWindow As Int16
        Dim cbReserved2 As Int16
        Dim lpReserved2 As Integer
        Dim hStdInput As Integer
        Dim hStdOutput As Integer
        Dim hStdError As Integer
    End Structure

    Public Declare Function WaitForSingleObject Lib "CoreDll.dll" (ByVal Handle As IntPtr, ByVal Wait As Integer) As Integer
    Public Declare Function GetLastError Lib "CoreDll.dll" () As Integer

    Public Declare Function CreateProcess Lib "coredll.dll" (ByVal imageName As String, ByVal cmdLine As String, ByVal lpProcessAttributes As IntPtr, ByVal lpThreadAttributes As IntPtr, ByVal boolInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As IntPtr, ByVal lpszCurrentDir As IntPtr, ByRef si As STARTUPINFO, ByRef pi As PROCESS_INFORMATION) As Integer
    Public Declare Function CloseHandle Lib "CoreDll.dll" (ByVal Handle As IntPtr) As Integer


    Public Const ERROR_SUCCESS As Integer = 0
    Public Const WAIT_ABANDONED As Integer = &H80
    Public Const WAIT_ABANDONED_0 As Integer = &H80
    ''' <summary>
    ''' &amp;HFFFFFFFF as an Integer literal is -1, so WAIT_FAILED and INFINITE share that value.
    ''' </summary>
    Public Const WAIT_FAILED As Integer = &HFFFFFFFF
    Public Const WAIT_IO_COMPLETION As Integer = &HC0
    Public Const WAIT_OBJECT_0 As Integer = 0
    Public Const WAIT_OBJECT_1 As Integer = 1
    Public Const WAIT_TIMEOUT As Integer = &H102
    Public Const INFINITE As Integer = &HFFFFFFFF


    Public Function StartProcess(ByVal szExePath As String, ByVal cmdLine As String) As Integer
        On Error Resume Next

        Dim pi As PROCESS_INFORMATION
        Dim si As STARTUPINFO
        Dim res As Integer

        ' cb must hold the structure's marshalled size so the native call reads the right amount.
        si.cb = System.Runtime.InteropServices.Marshal.SizeOf(GetType(STARTUPINFO))
        si.wShowWindow = 1

        ' All pointer arguments are zero, handles are not inherited, and creation flags are 0. A
        ' nonzero result means success.
        res = CreateProcess(szExePath, cmdLine, IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, si, pi)

        If res Then
            ' The result is the process handle's numeric value, taken before both handles are
            ' closed below. It serves as a nonzero success marker, not a usable handle.
            StartProcess = pi.hProcess.ToInt32

            CloseHandle(pi.hThread)
            CloseHandle(pi.hProcess)
            Return StartProcess
        Else
            ' Zero reports failure. GetLastError is not consulted here.
            Return 0
        End If

    End Function

    Public Function AppPath() As String
        Dim CodeBase As String
        ' CodeBase is a file URI. LocalPath turns it into a file-system path, and GetDirectoryName
        ' then drops the file name.
        CodeBase = New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath
        AppPath = System.IO.Path.GetDirectoryName(CodeBase)

        ' For example, "\Program Files\App" becomes "\Program Files\App\". A path already ending
        ' in "\" is unchanged.
        If Not (AppPath.EndsWith("\")) Then AppPath &= "\"
    End Function

    Public Function ReadProfileString(ByVal lpszProfileName As String, ByVal lpszKeyName As String) As String
        On Error Resume Next

        ' A missing file returns "", the same as a missing key, so callers cannot tell the two
        ' apart.
        If Not System.IO.File.Exists(lpszProfileName) Then
            Return ""
        End If

        Dim streamReader As New System.IO.StreamReader(lpszProfileName, System.Text.Encoding.ASCII)
        If streamReader Is Nothing Then Return ""
        Dim strLine As String = ""
        Dim strParts() As String
        Dim strValue As String = ""

        Do While Not streamReader.EndOfStream
            ' Lets the UI process messages while the file is read.
            System.Windows.Forms.Application.DoEvents()

            strLine = Replace(Trim(streamReader.ReadLine), vbNullChar, "")

            strParts = Split(strLine, "=")
            ' The key argument itself is not trimmed. A blank line gives an empty first part,
            ' which matches only an empty key.
            If Trim(strParts(0).ToUpper) = lpszKeyName.ToUpper Then
                ' The value starts after the key's length plus one character. For "Port=80" with
                ' key "Port": 7 - 5 = 2, giving "80". The first matching line wins.
                strValue = Trim(Right(strLine, Len(strLine) - (Len(lpszKeyName) + 1)))
                streamReader.Close()
                Exit Do
            End If
        Loop
        streamReader.Close()

        Return strValue
    End Function

    Public Function WriteProfileString(ByVal lpszProfileName As String, ByVal lpszKeyName As String, ByVal lpszString As String) As Boolean
        On Error Resume Next

        Dim strData As String = ""
        Dim bKeyFound As Boolean = False
        Dim streamWrite As System.IO.StreamWriter
        Dim streamRead As System.IO.StreamReader
        Dim strLine As String
        Dim strParts() As String

        ' Each existing line is re-emitted trimmed and free of null characters. Every line whose
        ' key matches is replaced, so duplicate keys all get the new value.
        If System.IO.File.Exists(lpszProfileName) Then
            streamRead = New System.IO.StreamReader(lpszProfileName, System.Text.Encoding.ASCII)
            If streamRead Is Nothing Then Return False

            strLine = ""
            Do While Not streamRead.EndOfStream
                System.Windows.Forms.Application.DoEvents()

                strLine = Replace(Trim(streamRead.ReadLine), vbNullChar, "")

                strParts = Split(strLine, "=")
                If Trim(strParts(0).ToUpper) = lpszKeyName.ToUpper Then
                    ' Written as "key=value" with no spaces around "=", the form the reader's
                    ' offset arithmetic expects.
                    strData &= Trim(lpszKeyName) & "=" & Trim(lpszString) & vbCrLf
                    bKeyFound = True
                Else
                    strData &= strLine & vbCrLf
                End If
            Loop
            streamRead.Close()

            ' An absent key is appended as the last line.
            If Not bKeyFound Then
                strData &= Trim(lpszKeyName) & "=" & Trim(lpszString) & vbCrLf
            End If
        Else
            strData &= Trim(lpszKeyName) & "=" & Trim(lpszString) & vbCrLf
        End If

        ' False overwrites the file with the rebuilt text in ASCII.
        streamWrite = New System.IO.StreamWriter(lpszProfileName, False, System.Text.Encoding.ASCII)

        streamWrite.Write(strData)
        streamWrite.Close()
        System.Windows.Forms.Application.DoEvents()

        ' On Error Resume Next continues past failures; Err tells whether any of them happened.
        Return Err.Number = 0
    End Function
End Module
