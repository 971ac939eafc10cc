Namespace STLibrary
Partial Public NotInheritable Class System

    ' Upper-case extensions, as STFile.FileExtension gives them.
    Public Shared ReadOnly AudioFileTypes As String() = {"MP3", "WAV", "WMA", "M4A", "AAC", "FLAC", "OGG", "OPUS", "AIF", "AIFF"}
    Public Shared ReadOnly PhotoFileTypes As String() = {"JPG", "JPEG", "PNG", "GIF", "BMP", "TIF", "TIFF", "HEIC"}
    Public Shared ReadOnly DocumentFileTypes As String() = {"DOC", "DOCX", "PDF", "TXT", "RTF", "ODT", "XLS", "XLSX", "PPT", "PPTX"}
    ' Lower-case container extensions whose files hold both MPEG and AAC streams.
    Public Shared ReadOnly GoodExtensions As String() = {"mp4", "m4v", "mov", "3gp"}
    ' The one form that every apostrophe variant becomes.
    Public Const SingleQuotes As String = "'"

End Class
End Namespace
