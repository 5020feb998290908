Imports System.IO
Public Class clsIni

    ''' <summary>
    ''' One parsed line of the file: the section it sits under, the text before the first "=", and
    ''' the text after it.
    ''' </summary>
    Public Structure stIniValue
        Dim Section As String
        Dim Item As String
        Dim Data As String
    End Structure
    ''' <summary>
    ''' Number of used entries in Ini, which are stored from index 1 to count; index 0 is never
    ''' filled.
    ''' </summary>
    Public count As Integer
    ''' <summary>
    ''' Shared cursor into Ini. Find, FindSection, read and ReadPrev move it, and Update, Delete and
    ''' Add act at or from its position, so a call order such as Find then Update depends on it.
    ''' </summary>
    Public gCurrent As Integer
    ''' <summary>
    ''' Path given to the last LoadFile, after tag replacement; Save writes here when it is given no
    ''' name.
    ''' </summary>
    Public gCurrentIni As String
    ''' <summary>
    ''' Set only by a successful LoadFile; read, ReadPrev and ReadEqual refuse to work until it is
    ''' True.
    ''' </summary>
    Public gInitialize As Boolean
    ''' <summary>
    ''' Fixed store of 3001 slots, so at most 3000 entries can be held, since slot 0 is unused.
    ''' </summary>
    Public Ini(3000) As stIniValue
    ''' <summary>
    ''' Turned on by DecryptPW when it meets a "$$" password, so that later saves encrypt CNN
    ''' passwords again.
    ''' </summary>
    Public Encrypt As Boolean
    ''' <summary>
    ''' Set by LoadFile from a flag entry in the file; when True, EncryptPW leaves passwords as
    ''' plain text.
    ''' </summary>
    Public NoEncrypt As Boolean = False
    ''' <summary>
    ''' Key handed to clsEncryption for both encrypting and decrypting the password part of CNN
    ''' entries.
    ''' </summary>
    Dim eKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
    ''' <summary>
    ''' Reads the whole file into Ini, replacing earlier contents from index 1, and resets the
    ''' cursor; with Create it makes a missing file first and then retries the open.
    ''' </summary>
    Public Function LoadFile(pFileName As String, Optional Create As Boolean = False) As Boolean
        On Error GoTo ErrorHandler
        ' WinDir Tag
        Dim iPos As Integer
        ' A "<WinDir>" tag in the path is replaced by the Windows folder with its trailing
        ' backslash, so callers write "<WinDir>name.ini".
        iPos = InStr(pFileName, "<WinDir>")
        If iPos > 0 Then
            ' If Found Replace Sub
            pFileName = Replace(pFileName, "<WinDir>", WinDir_Get)
        End If
        ' Else that's the Location
        gCurrentIni = pFileName
        ' This handler covers only the open; a failure there jumps to CreateFile, and every later
        ' error goes to ErrorHandler.
        On Error GoTo CreateFile
        FileOpen(99, pFileName, OpenMode.Input)
        On Error GoTo ErrorHandler

        Dim sBuffer As String, sSection As String
        Dim cCount As Integer, cEq As Integer
        sSection = ""
        cCount = 0
        ' "[Main]" becomes section "Main", and "Key=A=B" splits at the first "=" into item "Key"
        ' and data "A=B"; a line without "=" is stored whole as the item with empty data. Blank
        ' lines are skipped.
        Do While EOF(99) = False
            sBuffer = LineInput(99)
            If sBuffer <> "" Then
                If Left(sBuffer, 1) = "[" Then
                    'Section line
                    sSection = Mid(sBuffer, 2, Len(sBuffer) - 2)
                Else
                    'data line - parse out Item if there is a "="
                    cEq = InStr(sBuffer, "=")
                    cCount = cCount + 1
                    Ini(cCount).Section = sSection
                    If cEq > 0 Then
                        Ini(cCount).Item = Mid(sBuffer, 1, cEq - 1)
                        Ini(cCount).Data = Mid(sBuffer, cEq + 1, Len(sBuffer) - cEq)
                    Else
                        Ini(cCount).Item = sBuffer
                        Ini(cCount).Data = ""
                    End If
                End If
                ' Checks the most recently stored entry after each non-blank line, including
                ' section lines, so the flag is set once that section holds NO_ENCRYPT=TRUE.
                If sSection = "MELLAFEN" And Ini(cCount).Item = "NO_ENCRYPT" And Ini(cCount).Data = "TRUE" Then
                    NoEncrypt = True
                End If
            End If
        Loop
        ' The cursor starts at 1, and read increments it before reading.
        gCurrent = 1
        count = cCount
        LoadFile = True
        gInitialize = True
        FileClose(99)
        Exit Function
' Save is called with the file name, and Resume then repeats the failed FileOpen on the file that
' now exists.
CreateFile:
        If Create = True Then
            Save(pFileName)
            ' Save writes no file while no entries are loaded, so the empty file is made here.
            If Not IO.File.Exists(pFileName) Then IO.File.WriteAllText(pFileName, "")
            Resume
        End If
        ' Without Create, it falls through into ErrorHandler, which closes unit 99 and returns
        ' False.
        LoadFile = False
ErrorHandler:
        FileClose(99)
        Exit Function
    End Function
    ''' <summary>
    ''' Advances the cursor and returns that entry; past the last entry the cursor stays at count
    ''' and Nothing is returned.
    ''' </summary>
    Public Function read() As stIniValue
        On Error GoTo ErrorHandler
        If gInitialize = False Then
            MsgBox("No File Loaded")
            Exit Function
        End If
        gCurrent = gCurrent + 1
        If gCurrent > count Then
            gCurrent = count
            read = Nothing
            Exit Function
        End If
        read = Ini(gCurrent)
        Exit Function
ErrorHandler:
        ' Reports the error, then RETRY repeats the failing statement, IGNORE returns an empty
        ' result, and any other answer ends the message loop of the current thread.
        cErrCtl.ErrorEvent("clsCN\????\Error " & Err.Number & "-" & Err.Description)
        Select Case cErrCtl.gRTN
            Case "RETRY" : Resume
            Case "IGNORE" : Exit Function
        End Select
        Application.ExitThread()
    End Function
    ''' <summary>
    ''' Steps the cursor back and returns that entry, stopping at entry 1 instead of going below it.
    ''' </summary>
    Public Function ReadPrev() As stIniValue
        On Error GoTo ErrorHandler
        If gInitialize = False Then
            MsgBox("Nofile Loaded")
            Exit Function
        End If
        gCurrent = gCurrent - 1
        If gCurrent < 1 Then
            gCurrent = 1
        End If
        ReadPrev = Ini(gCurrent)
        Exit Function
ErrorHandler:
        cErrCtl.ErrorEvent("clsCN\????\Error " & Err.Number & "-" & Err.Description)
        Select Case cErrCtl.gRTN
            Case "RETRY" : Resume
            Case "IGNORE" : Exit Function
        End Select
        Application.ExitThread()
    End Function
    Public Function WinDir_Get() As String
        ' Environ returns "" for an unset variable, so a result of just "\" means winbootdir is
        ' missing, and SystemRoot is used instead.
        WinDir_Get = Environ("winbootdir") & "\"
        If WinDir_Get = "\" Then
            WinDir_Get = Environ("SystemRoot") & "\"
        End If
    End Function
    ''' <summary>
    ''' Inserts the entry after the last entry of the first block with that section, or appends it
    ''' with a new section when none exists. "NOT FOUND" data is dropped, since it is Find's miss
    ''' marker.
    ''' </summary>
    Public Sub Add(pSection As String, pItem As String, pData As String)
        Dim cCount As Integer
        On Error GoTo ErrorHandler
        If pData = "NOT FOUND" Then Exit Sub
        If FindSection(pSection, False) = False Then
            'if section not found add it at the end
            gCurrent = count + 1
        End If
        ' With entries 1 A, 2 A, 3 B and count 3, adding to A: FindSection sets the cursor to 1,
        ' this loop stops at 3, entry 3 moves to 4, and the new entry lands at 3 with count 4.
        While gCurrent <= count
            If Ini(gCurrent).Section <> pSection Then Exit While
            gCurrent = gCurrent + 1
        End While
        If gCurrent <= count Then
            For cCount = count To gCurrent Step -1
                Ini(cCount + 1).Item = Ini(cCount).Item
                Ini(cCount + 1).Section = Ini(cCount).Section
                Ini(cCount + 1).Data = Ini(cCount).Data
            Next cCount
            count = count + 1
        Else
            count = count + 1
            gCurrent = count
        End If
        Ini(gCurrent).Section = pSection
        Ini(gCurrent).Item = pItem
        Ini(gCurrent).Data = pData
        Exit Sub
ErrorHandler:
        cErrCtl.ErrorEvent("clsCN\????\Error " & Err.Number & "-" & Err.Description)
        Select Case cErrCtl.gRTN
            Case "RETRY" : Resume
            Case "IGNORE" : Exit Sub
        End Select
        Application.ExitThread()
    End Sub
    ''' <summary>
    ''' Returns the data of the first entry matching both section and item, searching from entry 1
    ''' or, with pContinue, from the entry after the cursor. The cursor is left on the match so that
    ''' Update and Delete can act on it.
    ''' </summary>
    Public Function Find(pSection As String, pItem As String, Optional pDefault As String = "", Optional pContinue As Boolean = False) As String
        Dim cCount As Integer
        On Error GoTo ErrorHandler
        If pContinue = False Then
            gCurrent = 1
        Else
            gCurrent = gCurrent + 1
        End If
        For cCount = gCurrent To count
            If pSection = Ini(cCount).Section Then
                If pItem = Ini(cCount).Item Then
                    Find = Ini(cCount).Data
                    ' A CNN entry is decrypted in place in the array, so the stored value stays
                    ' plain until Save encrypts it again.
                    If pItem = "CNN" Then
                        Ini(cCount).Data = DecryptPW(Ini(cCount).Data)
                        Find = Ini(cCount).Data
                    End If
                    gCurrent = cCount
                    Exit Function
                End If
            End If
        Next cCount
        ' On a miss, a non-empty default is returned; otherwise the caller gets the literal "NOT
        ' FOUND", which Add, Change and Delete test for.
        If (pDefault <> "") And (Find = "") Then Find = pDefault : Exit Function
        Find = "NOT FOUND"
        Exit Function
ErrorHandler:
        cErrCtl.ErrorEvent("clsCN\????\Error " & Err.Number & "-" & Err.Description)
        Select Case cErrCtl.gRTN
            Case "RETRY" : Resume
            Case "IGNORE" : Exit Function
        End Select
        Application.ExitThread()
    End Function
    ''' <summary>
    ''' Moves the cursor to the first entry of the section. By default the search starts at the
    ''' cursor itself, not after it, and on a miss the cursor is left unchanged.
    ''' </summary>
    Public Function FindSection(pSection As String, Optional pContinue As Boolean = True) As Boolean
        Dim cCount As Integer
        On Error GoTo ErrorHandler
        If pContinue = False Then
            gCurrent = 1
        End If
        For cCount = gCurrent To count
            If pSection = Ini(cCount).Section Then
                FindSection = True
                gCurrent = cCount
                Exit Function
            End If
        Next cCount
        Exit Function
ErrorHandler:
        cErrCtl.ErrorEvent("clsCN\????\Error " & Err.Number & "-" & Err.Description)
        Select Case cErrCtl.gRTN
            Case "RETRY" : Resume
            Case "IGNORE" : Exit Function
        End Select
        Application.ExitThread()
    End Function

    ''' <summary>
    ''' Writes the entries as ini text, emitting a "[section]" header whenever the section differs
    ''' from the entry before it. Nothing is written when there are no entries or when every entry
    ''' is blank.
    ''' </summary>
    Public Sub Save(Optional pFileName As String = "")
        On Error GoTo ErrorHandler
        If count <= 0 Then Exit Sub
        If pFileName = "" Then pFileName = gCurrentIni
        Dim StringIni As String, cCount As Integer, sName As String
        Dim bytContent() As Byte, bytContentUBound As Long
        Dim File As FileStream
        Dim Nonempty As Boolean = False

        For cCount = 1 To count
            If Trim(Ini(cCount).Data) <> "" Or Trim(Ini(cCount).Item) <> "" Or Trim(Ini(cCount).Section) <> "" Then
                Nonempty = True
                Exit For
            End If
        Next cCount
        If Nonempty = False Then
            Exit Sub
        End If
        For cCount = 1 To count
            ' sName starts as Nothing, which VB compares equal to "", so leading entries with an
            ' empty section are written without a header.
            If sName <> Ini(cCount).Section Then
                StringIni = StringIni & "[" & Trim(Ini(cCount).Section) & "]" & vbCrLf
                sName = Ini(cCount).Section
            End If
            ' CNN data is encrypted in the array itself, so the values held after Save carry the
            ' "$$" form.
            If Ini(cCount).Item = "CNN" Then Ini(cCount).Data = EncryptPW(Ini(cCount).Data)
            StringIni = StringIni & Ini(cCount).Item & "=" & Ini(cCount).Data
            ' CRLF goes only between lines, so the file has no trailing newline; the text is
            ' trimmed again before writing.
            If cCount < count Then
                StringIni = StringIni & vbCrLf
            End If
        Next cCount
        If Len(Trim(StringIni)) > 0 Then
            ' Convert the string into its binary representation.
            bytContent = StringToArray(Trim(StringIni))
            ' Know the content and compute the indexes you need.
            bytContentUBound = UBound(bytContent)

            ' An existing file is truncated in place. A new file is created, and CACLS is launched
            ' without waiting to grant the Users group change access to it.
            If IO.File.Exists(pFileName) Then
                File = New FileStream(pFileName, FileMode.Truncate)
            Else
                File = New FileStream(pFileName, FileMode.Create)
                Shell("CACLS " & Chr(34) & pFileName & Chr(34) & " /t /e /g Users:C")
            End If

            File.Write(bytContent, 0, bytContentUBound + 1)
            File.Close()
        End If
        Exit Sub
ErrorHandler:
        cErrCtl.ErrorEvent("clsCN\????\Error " & Err.Number & "-" & Err.Description)
        ' Except on RETRY, the stream is closed so the file is not left locked.
        If cErrCtl.gRTN <> "RETRY" AndAlso File IsNot Nothing Then File.Close()
        Select Case cErrCtl.gRTN
            Case "RETRY" : Resume
            Case "IGNORE" : Exit Sub
        End Select
        Application.ExitThread()
    End Sub
    Public Function StringToArray(ByVal vString As String) As Byte()
        ' Uses the system default ANSI code page, so characters outside it do not survive the
        ' round trip with ArrayToString.
        Return System.Text.Encoding.Default.GetBytes(vString)
    End Function

    Public Function ArrayToString(ByVal vArray As Byte()) As String
        Return System.Text.Encoding.Default.GetString(vArray)
    End Function
    ''' <summary>
    ''' Overwrites the data of the entry under the cursor, so it must follow a Find or FindSection
    ''' that landed on the intended entry.
    ''' </summary>
    Public Sub Update(pData As String)
        On Error GoTo ErrorHandler
        Ini(gCurrent).Data = pData
        Exit Sub
ErrorHandler:
        cErrCtl.ErrorEvent("clsCN\????\Error " & Err.Number & "-" & Err.Description)
        Select Case cErrCtl.gRTN
            Case "RETRY" : Resume
            Case "IGNORE" : Exit Sub
        End Select
        Application.ExitThread()
    End Sub
    ''' <summary>
    ''' Removes the entry under the cursor by shifting later entries down one place. A section with
    ''' an item removes that item's first match, a section alone removes that section's first entry,
    ''' and no arguments remove the current entry.
    ''' </summary>
    Public Function Delete(Optional pSection As String = "", Optional pItem As String = "") As Boolean
        Dim cCount As Integer
        On Error GoTo ErrorHandler
        Delete = False
        If pSection <> "" Then
            If pItem <> "" Then
                If Find(pSection, pItem) = "NOT FOUND" Then Exit Function
            Else
                If FindSection(pSection, False) = False Then Exit Function
            End If
        End If
        ' With count 4 and the cursor on 2, entries 3 and 4 move to 2 and 3, and count becomes 3.
        gCurrent = gCurrent + 1
        For cCount = gCurrent To count
            Ini(cCount - 1).Item = Ini(cCount).Item
            Ini(cCount - 1).Section = Ini(cCount).Section
            Ini(cCount - 1).Data = Ini(cCount).Data
        Next cCount
        Ini(count).Item = ""
        Ini(count).Section = ""
        Ini(count).Data = Ini(cCount).Data
        count = count - 1
        Delete = True
        Exit Function
ErrorHandler:
        cErrCtl.ErrorEvent("clsCN\????\Error " & Err.Number & "-" & Err.Description)
        Select Case cErrCtl.gRTN
            Case "RETRY" : Resume
            Case "IGNORE" : Exit Function
        End Select
        Application.ExitThread()
    End Function
    ''' <summary>
    ''' Only count and slot 1 are reset; older slots keep their text but lie beyond count, where Add
    ''' overwrites them.
    ''' </summary>
    Public Sub clear()
        On Error GoTo ErrorHandler
        count = 0
        Ini(1).Section = ""
        Ini(1).Item = ""
        Ini(1).Data = ""
        Exit Sub
ErrorHandler:
        cErrCtl.ErrorEvent("clsCN\????\Error " & Err.Number & "-" & Err.Description)
        Select Case cErrCtl.gRTN
            Case "RETRY" : Resume
            Case "IGNORE" : Exit Sub
        End Select
        Application.ExitThread()
    End Sub
    ''' <summary>
    ''' Sets an item's data, encrypting CNN values first; it updates the match Find leaves under the
    ''' cursor, or adds the item when it is missing.
    ''' </summary>
    Public Sub Change(pSection As String, pItem As String, pData As String)
        On Error GoTo ErrorHandler
        If pData = "NOT FOUND" Then Exit Sub
        If pItem = "CNN" Then pData = EncryptPW(pData)
        If Find(pSection, pItem) = "NOT FOUND" Then Add(pSection, pItem, pData) : Exit Sub
        Update(pData)
        Exit Sub
ErrorHandler:
        cErrCtl.ErrorEvent("clsCN\????\Error " & Err.Number & "-" & Err.Description)
        Select Case cErrCtl.gRTN
            Case "RETRY" : Resume
            Case "IGNORE" : Exit Sub
        End Select
        Application.ExitThread()
    End Sub
    Private Function EncryptPW(pCNN As String) As String
        ' Only the value after "Password=" is encrypted. For "Server=x;Password=abc;User=y",
        ' iStart is 18 and iEnd becomes 22, giving the parts "Server=x;Password=", "abc" and
        ' ";User=y".
        If Encrypt = False Or NoEncrypt = True Then EncryptPW = pCNN : Exit Function
        If pCNN.IndexOf("Password=") < 0 Then EncryptPW = pCNN : Exit Function
        Dim Enc As New clsEncryption
        Dim Array As String() = New String(1) {}
        Dim iStart As Integer = 0, iEnd As Integer = 0, sBuffer As String = ""
        iStart = pCNN.IndexOf("Password=") + 9
        iEnd = pCNN.IndexOf(";", iStart)
        If iEnd = -1 Then
            iEnd = pCNN.Length
        End If
        iEnd = iEnd + 1
        Array(0) = Mid(pCNN, 1, iStart)
        Array(1) = Mid(pCNN, iEnd)
        sBuffer = Mid(pCNN, iStart + 1, iEnd - iStart - 1)
        ' A "$$" prefix marks a password that is already encrypted, so the string is returned
        ' unchanged and not encrypted twice.
        If Mid(sBuffer, 1, 2) = "$$" Then
            EncryptPW = pCNN

        Else
            'have PW
            Encrypt = True
            sBuffer = Enc.EncryptStr(sBuffer, eKey)
            Return Array(0) + "$$" + sBuffer + Array(1)
        End If
    End Function
    ''' <summary>
    ''' Reverses EncryptPW on the same split. Only values that start with "$$" are decrypted, and
    ''' any exception leaves the input string unchanged.
    ''' </summary>
    Private Function DecryptPW(pCNN As String) As String
        DecryptPW = pCNN
        Dim iStart As Integer = 0, iEnd As Integer = 0, sBuffer As String = ""
        Dim Enc As New clsEncryption
        Dim Array As String() = New String(1) {}
        Try
            If pCNN.IndexOf("Password=") < 0 Then Exit Function
            iStart = pCNN.IndexOf("Password=") + 9
            iEnd = pCNN.IndexOf(";", iStart)
            If iEnd = -1 Then
                iEnd = pCNN.Length
            End If
            iEnd = iEnd + 1
            Array(0) = Mid(pCNN, 1, iStart)
            Array(1) = Mid(pCNN, iEnd)
            sBuffer = Mid(pCNN, iStart + 1, iEnd - iStart - 1)
            If Mid(sBuffer, 1, 2) = "$$" Then
                Encrypt = True
                sBuffer = Enc.DecryptStr(Mid(sBuffer, 3), eKey)
                DecryptPW = Array(0) + sBuffer + Array(1)
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Finds the next entry after the cursor with the same section and item as the current one, or
    ''' with those given, which walks through duplicate keys.
    ''' </summary>
    Public Function ReadEqual(Optional pSection As String = "", Optional pItem As String = "") As String
        On Error GoTo ErrorHandler
        If gInitialize = False Then
            MsgBox("No File Loaded")
            Exit Function
        End If
        If pSection = "" Then pSection = Ini(gCurrent).Section
        If pItem = "" Then pItem = Ini(gCurrent).Item
        ReadEqual = Find(pSection, pItem, , True)
        Exit Function
ErrorHandler:
        cErrCtl.ErrorEvent("clsCN\????\Error " & Err.Number & "-" & Err.Description)
        Select Case cErrCtl.gRTN
            Case "RETRY" : Resume
            Case "IGNORE" : Exit Function
        End Select
        Application.ExitThread()
    End Function
    ''' <summary>
    ''' Deletes a fixed ini file in pWinDir by writing a batch file to pAppDataDir, running it
    ''' through the shell, waiting for it and removing it. Both folders are joined by plain
    ''' concatenation, so they must end with a backslash.
    ''' </summary>
    Public Sub RemoveWindowsINI(pWinDir As String, pAppDataDir As String)
        Dim fileContent As String = "del " & Chr(34) & pWinDir & "Mellafen.ini" & Chr(34) & vbNewLine + vbNewLine + "exit"
        Dim fileName As String = "remINI.bat"
        Dim batFilePath As String = pAppDataDir + fileName

        Try
            ' Write the Content to The Bat file "filename.bat"

            If File.Exists(batFilePath) Then

                File.Delete(batFilePath)
            End If

            IO.File.WriteAllText(batFilePath, fileContent)

            Dim psi As New System.Diagnostics.ProcessStartInfo
            psi.UseShellExecute = True
            psi.WorkingDirectory = pAppDataDir
            psi.FileName = fileName

            ' A launch failure is ignored so the batch file is still removed; other errors are
            ' shown in a message box.
            Try
                Dim p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
                p.WaitForExit()
            Catch ex As Exception

            End Try
            IO.File.Delete(batFilePath)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
