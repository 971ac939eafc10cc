' Holds static helpers that run an external command and capture its output, split Windows paths at
' the last backslash and dot, build temp file names and test extensions against the class's type
' lists. RunAndWait returns nothing, so a caller reads RunAndWaitOutput after the call.
Imports System.IO

Namespace STLibrary
Partial Public NotInheritable Class System

    ''' <summary>
    ''' This field is emptied at the start of each run, so a run that fails before its output is
    ''' read leaves it empty.
    ''' </summary>
    Public Shared RunAndWaitOutput As String
    Public Shared Sub RunAndWait(sCmd As String, sArg As String)
        Try
            RunAndWaitOutput = String.Empty
            Dim proc As New Process
            proc.StartInfo.FileName = sCmd
            proc.StartInfo.UseShellExecute = False
            proc.StartInfo.CreateNoWindow = True
            proc.StartInfo.RedirectStandardOutput = True
            proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            proc.StartInfo.Arguments = sArg
            proc.Start()
            ' Reading all output before WaitForExit means a child that fills the redirected pipe
            ' is never left waiting for a reader.
            RunAndWaitOutput = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            proc.Close()
        Catch
            ' Errors are swallowed, and the message shows only when sCmd is not an existing file.
            If Not (IO.File.Exists(sCmd)) Then
                MsgBox("An external command process needed to run " _
                + sCmd.Substring(sCmd.LastIndexOf("\"c) + 1) + " (exit code (10)) is missing or unknown.",
                       MsgBoxStyle.Critical,
                       "Important Command Missing")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' For example, "C:\x\a.txt" and "C:\x\y\b.txt" give {"a.txt", "y\b.txt", "C:\x\"}. If sInB
    ''' lacks that folder, it comes back unchanged.
    ''' </summary>
    Public Shared Function PathDiff(sInA As String, sInB As String) As String()
        Dim sFolder As String = sInA.Substring(0, sInA.LastIndexOf("\"c) + 1)
        If (sInB.Contains(sFolder)) Then Return {Replace(sInA, sFolder, String.Empty), Replace(sInB, sFolder, String.Empty), sFolder}
        Return {Replace(sInA, sFolder, String.Empty), sInB, sFolder}
    End Function
    Public Shared Function ApplicationExeName() As String
        'YOURPROGRAM.EXE
        Return AppDomain.CurrentDomain.FriendlyName
    End Function
    Public Shared Function ApplicationPath() As String
        'C:\PROGRAM FILES\YOURPROGRAM
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c)
    End Function

    Public Shared Function GetFileName(sFile As String) As String
        'FILENAME
        Dim s As String = sFile.Substring(sFile.LastIndexOf("\"c) + 1)
        If (Not s.Contains("."c)) Then Return s 'NO EXTENSION
        Return s.Substring(0, s.LastIndexOf("."c)) 'FILENAME WITHOUT EXTENSION
    End Function
    Public Shared Function GetFilePath(sFile As String) As String
        'C:\FOLDER\
        Return sFile.Substring(0, sFile.LastIndexOf("\"c) + 1)
    End Function
    Public Shared Function GetFileExtension(sFile As String) As String
        'EXTENSION
        Dim s As String = sFile.Substring(sFile.LastIndexOf("\"c) + 1)
        If (Not s.Contains("."c)) Then Return String.Empty 'NO EXTENSION
        Return s.Substring(s.LastIndexOf("."c) + 1) 'EXTENSION
    End Function
    ''' <summary>
    ''' This only builds a GUID-based name, with Extension given without its dot; SubFolder is
    ''' created, but the file is not.
    ''' </summary>
    Public Shared Function GetTempFile(Optional Extension As String = "tmp", Optional SubFolder As String = "") As String
        Dim sPath As String = Path.GetTempPath()
        If (SubFolder <> String.Empty) Then
            sPath &= SubFolder & "\"c
            Directory.CreateDirectory(sPath)
        End If
        Return sPath & Guid.NewGuid().ToString() & "." & Extension
    End Function
    Public Shared Function IsFileTypeAudio(sExtension As String) As Boolean
        ' Contains compares exactly, so the case of sExtension must match the list entries.
        Return AudioFileTypes.Contains(sExtension)
    End Function

    Public Shared Function IsFileTypePhoto(sExtension As String) As Boolean
        Return PhotoFileTypes.Contains(sExtension)
    End Function
    Public Shared Function IsFileTypeDocument(sExtension As String) As Boolean
        Return DocumentFileTypes.Contains(sExtension)
    End Function

End Class
End Namespace
