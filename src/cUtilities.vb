' Shared helpers for value conversions and file housekeeping that need no instance state. The
' string converters return a default for Nothing, empty or unparsable text instead of throwing.
' The file helpers catch exceptions and report a Boolean or a count. DeleteFilesFromFolder picks
' files by mask and age and passes each one to DeleteFile, which checks FileExists and then
' retries the delete.
Option Strict On
Option Explicit On

Public Class cUtilities

    Public Shared Function BoolToNumber(ByVal bVal As Boolean) As Integer
        If bVal Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Adds a trailing backslash so a folder path can be joined to a file name, e.g. "C:\Logs"
    ''' becomes "C:\Logs\". ByRef changes the caller's string in place. Nothing becomes an empty
    ''' string, and an empty string gets no slash.
    ''' </summary>
    Public Shared Sub CheckForLastSlash(ByRef szFile As String)
        If szFile Is Nothing Then szFile = String.Empty

        If szFile.Length > 0 Then
            If Mid(szFile, szFile.Length, 1) <> "\" Then
                szFile = szFile & "\"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the folder already exists or was just created. An exception from either
    ''' the existence check or CreateDirectory makes the result False.
    ''' </summary>
    Public Shared Function CreateFolder(ByVal szFolder As String) As Boolean
        Dim bExists As Boolean
        Dim bFailed As Boolean

        bExists = False
        bFailed = False

        Try
            bExists = System.IO.Directory.Exists(szFolder)
        Catch e As Exception
            bFailed = True
        End Try

        If bExists = False Then
            Try
                System.IO.Directory.CreateDirectory(szFolder)
            Catch e As Exception
                bFailed = True
            End Try
        End If

        Return Not bFailed

    End Function

    ''' <summary>
    ''' The / operator gives a Double, so 12345 becomes 123.45 and -250 becomes -2.5.
    ''' </summary>
    Public Shared Function LongToVal(ByVal lVal As Long) As Double

        LongToVal = 0

        If lVal = 0 Then Exit Function

        Try
            LongToVal = lVal / 100
        Catch e As Exception
            LongToVal = 0
            Exit Function
        End Try

    End Function

    Public Shared Function StringFromVal(ByVal szVal As String) As String
        If szVal Is Nothing Then
            Return String.Empty
        Else
            Return szVal
        End If

    End Function

    ''' <summary>
    ''' ByRef lets the helper set the caller's variable to Nothing, so a second call exits at once.
    ''' Errors from Close and Dispose are swallowed.
    ''' </summary>
    Public Shared Sub CloseStreamWriter(ByRef fs As System.IO.StreamWriter)

        If fs Is Nothing Then Exit Sub

        Try
            fs.Close()
        Catch e As Exception

        End Try

        Try
            fs.Dispose()
        Catch e As Exception

        End Try

        fs = Nothing

    End Sub

    Public Shared Function FileExists(ByVal szFile As String) As Boolean

        Dim bFound As Boolean

        bFound = False

        Try
            bFound = System.IO.File.Exists(szFile)
        Catch e As Exception
            bFound = False
        End Try

        Return bFound
    End Function

    ''' <summary>
    ''' Returns how many matching files were deleted. With iGreaterThanDays zero or negative, every
    ''' match is deleted. Otherwise a file goes only if its last write is strictly more than that
    ''' many fractional days ago: with 7, a file written 7.5 days ago is deleted and one written 6.9
    ''' days ago stays.
    ''' </summary>
    Public Shared Function DeleteFilesFromFolder(ByVal szFolder As String, ByVal szMask As String, ByVal iGreaterThanDays As Integer) As Long
        Dim bAddToDelete As Boolean
        Dim ts As System.TimeSpan
        Dim lCount As Long
        Dim szaFiles() As String
        Dim szFile As String
        Dim oFI As System.IO.FileInfo

        lCount = 0

        If System.IO.Directory.Exists(szFolder) = True Then
            Try
                szaFiles = System.IO.Directory.GetFiles(szFolder, szMask)
            Catch e As Exception
                ' An unreadable folder or a bad mask yields no files and a count of 0.
                szaFiles = Nothing
            End Try

            If Not szaFiles Is Nothing Then
                If szaFiles.Length > 0 Then
                    For Each szFile In szaFiles

                        bAddToDelete = False

                        If iGreaterThanDays > 0 Then
                            oFI = New System.IO.FileInfo(szFile)
                            Try
                                ts = System.DateTime.Now - oFI.LastWriteTime

                                If ts.TotalDays > iGreaterThanDays Then bAddToDelete = True

                            Catch e As Exception
                                ' A file whose timestamp cannot be read is kept.
                                bAddToDelete = False
                            End Try
                        Else
                            bAddToDelete = True
                        End If

                        If bAddToDelete = True Then
                            If DeleteFile(szFile) = True Then
                                lCount = lCount + 1
                            End If
                        End If

                    Next
                End If
            End If

        End If

        Return lCount

    End Function
    ''' <summary>
    ''' Makes up to five attempts, sleeping 300 ms after each failure, so a file briefly locked by
    ''' another process can still be removed. A Nothing name or a file that is not there counts as
    ''' deleted and returns True.
    ''' </summary>
    Public Shared Function DeleteFile(ByVal szFileName As String) As Boolean

        Dim bDeleted As Boolean
        Dim i As Integer

        bDeleted = False

        If Not szFileName Is Nothing Then
            If FileExists(szFileName) = True Then
                For i = 1 To 5
                    Try
                        System.IO.File.Delete(szFileName)
                        bDeleted = True
                    Catch ex As Exception
                        bDeleted = False
                    End Try

                    If bDeleted = True Then Exit For

                    System.Threading.Thread.Sleep(300)

                Next

            Else
                bDeleted = True
            End If
        Else
            bDeleted = True
        End If

        Return bDeleted

    End Function

    ''' <summary>
    ''' CInt takes any text VB can convert, so "3.7" rounds to 4. Nothing, empty, non-numeric or
    ''' out-of-range text gives 0.
    ''' </summary>
    Public Shared Function StringToInt(ByVal szVal As String) As Integer

        StringToInt = 0

        If szVal Is Nothing Then Exit Function
        If szVal.Length = 0 Then Exit Function

        Try
            StringToInt = CInt(szVal)
        Catch e As Exception
            StringToInt = 0
            Exit Function
        End Try

    End Function

    Public Shared Function StringToLong(ByVal szVal As String) As Long

        StringToLong = 0

        If szVal Is Nothing Then Exit Function
        If szVal.Length = 0 Then Exit Function

        Try
            StringToLong = CLng(szVal)
        Catch e As Exception
            StringToLong = 0
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Matches "1", "Y", "YES" or "TRUE" without regard to case and without trimming, so " yes" is
    ''' False. Nothing, empty and every other value fall through to the default of False.
    ''' </summary>
    Public Shared Function StringToBool(ByVal szVal As String) As Boolean
        Dim szTest As String

        If szVal Is Nothing Then Exit Function
        If szVal.Length = 0 Then Exit Function

        szTest = szVal.ToUpper
        If szTest = "1" Then
            StringToBool = True
        ElseIf szTest = "Y" Then
            StringToBool = True
        ElseIf szTest = "YES" Then
            StringToBool = True
        ElseIf szTest = "TRUE" Then
            StringToBool = True
        End If
    End Function

End Class
