' Converts between arbitrary names and names that are legal as file names, and back again. It does
' this by replacing each forbidden character with an ampersand token and by prefixing reserved
' device names. It also splits and joins paths, names and extensions, shortens long paths for
' display, probes file and folder access, shows open-file dialogs and moves file contents to and
' from base64. The shared constructor builds the token map and a matching character array once,
' and EncodeName, DecodeName, HasEncodedCharacters and StripIllegalCharacters all read that shared
' state. Option Compare Text makes = and <> on strings ignore case, so device names match in any
' case.
Option Compare Text

Imports System.Collections.Specialized
Imports System.IO
Imports System.Security
Imports System.Security.Permissions
Imports System.Windows.Forms

Public Class Files

   ''' <summary>
   ''' Keys are the single forbidden characters and values are their tokens. Index i of the keys
   ''' lines up with index i of sIllegalCharacterArray, and the integer indexer used in
   ''' HasEncodedCharacters returns the token at that index.
   ''' </summary>
   Private Shared sIllegalCharacterMap As New NameValueCollection()
   ''' <summary>
   ''' Starts empty and is replaced in the shared constructor by one Char per map key, so IndexOfAny
   ''' and Strings.Strip see the same nine characters that the map encodes.
   ''' </summary>
   Private Shared sIllegalCharacterArray As Char() = New Char() {}
   ''' <summary>
   ''' These are the whole names that EncodeName prefixes with "&amp;". They are matched with =
   ''' under Option Compare Text, so "nul" and "Nul" count as well.
   ''' </summary>
   Private Shared sDosDriverNames As String() = {"CON", "AUX", "NUL", "CLOCK$", "COM1", "COM2", "COM3", "COM4", "PRN", "LPT1", "LPT2", "LPT3"}


   '######################################################################################################################################
   Shared Sub New()
      ' The order of these adds sets the order of sIllegalCharacterArray. The tokens have no
      ' terminator, so literal token text in an input must be escaped as "&amp" by EncodeName for
      ' decoding to give it back.
      sIllegalCharacterMap.Add("\", "&bslash")
      sIllegalCharacterMap.Add("/", "&slash")
      sIllegalCharacterMap.Add(":", "&colon")
      sIllegalCharacterMap.Add("*", "&astrsk")
      sIllegalCharacterMap.Add("?", "&questn")
      sIllegalCharacterMap.Add("|", "&pipe")
      sIllegalCharacterMap.Add("""", "&quot")
      sIllegalCharacterMap.Add("<", "&lt")
      sIllegalCharacterMap.Add(">", "&gt")

      ' Every key is one character long, so Convert.ToChar on each key string succeeds and the
      ' array ends up with nine entries.
      ReDim sIllegalCharacterArray(sIllegalCharacterMap.Count - 1)
      For i As Int32 = 0 To sIllegalCharacterMap.Count - 1
         sIllegalCharacterArray(i) = System.Convert.ToChar(sIllegalCharacterMap.AllKeys(i))
      Next
   End Sub


   '######################################################################################################################################
   Private Shared Function IsDosDeviceDriverName(ByVal name As String) As Boolean
      ' Compares the whole name only: "CON" matches, but "CON.txt" and " CON" do not. When nothing
      ' matches, the function ends without Return and yields False.
      For Each driverName As String In sDosDriverNames
         If name = driverName Then Return True
      Next
   End Function


   ''' <summary>
   ''' Reports whether name already holds token text, so EncodeName knows a literal "&amp;" must be
   ''' escaped for the round trip to work. Without any "&amp;" it ends without Return and yields
   ''' False. With considerAmpersands set, "&amp;amp" itself also counts.
   ''' </summary>
   Private Shared Function HasEncodedCharacters(ByVal name As String, ByVal considerAmpersands As Boolean) As Boolean
      If name.IndexOf("&") >= 0 Then
         ' IndexOf is not affected by Option Compare Text, and all tokens are lower case, so
         ' lowering this copy lets "&COLON" be found too.
         name = name.ToLower()

         For i As Int32 = 0 To sIllegalCharacterMap.Count - 1
            If name.IndexOf(sIllegalCharacterMap(i)) >= 0 Then Return True
         Next

         If considerAmpersands AndAlso name.IndexOf("&amp") >= 0 Then Return True
         Return False
      End If
   End Function


   ''' <summary>
   ''' Reverses EncodeName. Nothing in gives Nothing out, because the function ends without Return.
   ''' </summary>
   Public Shared Function DecodeName(ByVal name As String) As String
      If Not name Is Nothing Then
         ' Undoes the device prefix first: "&NUL" returns "NUL" with no further decoding. An
         ' escaped name such as "&ampNUL" is not caught here, because its remainder is "ampNUL".
         If name.StartsWith("&") AndAlso name.Length > 1 AndAlso IsDosDeviceDriverName(name.Substring(1)) Then
            Return name.Substring(1)
         End If

         Dim decoded As String = Strings.Substitute(name, sIllegalCharacterMap, True)
         If Not decoded Is Nothing Then
            ' "&amp" is expanded last. That way an escaped literal such as "&ampcolon" becomes
            ' "&colon" and is not turned into a colon.
            decoded = decoded.Replace("&amp", "&")
         End If
         Return decoded
      End If
   End Function

   ''' <summary>
   ''' The extension is split off first and handed back undecoded through the ByRef argument; only
   ''' the rest is decoded. For "a&amp;colonb.txt", extension becomes "txt" and the result is "a:b".
   ''' </summary>
   Public Shared Function DecodeName(ByVal name As String, ByRef extension As String) As String
      extension = GetExtension(name)
      Return DecodeName(TrimExtension(name))
   End Function


   ''' <summary>
   ''' The checks run in a fixed order. Names with forbidden characters get full token encoding.
   ''' Names that already look encoded get every "&amp;" escaped. Bare device names get a "&amp;"
   ''' prefix. Everything else, including "a&amp;b", is returned as is, and Nothing returns Nothing.
   ''' </summary>
   Public Shared Function EncodeName(ByVal name As String) As String
      If Not name Is Nothing Then
         ' "&" is escaped before tokens are inserted, so the tokens' own "&" is not doubled. For
         ' example, "a:b&c" becomes "a&colonb&ampc".
         If name.IndexOfAny(sIllegalCharacterArray) >= 0 Then
            Dim encoded As String = name.Replace("&", "&amp")
            ' No device name contains a forbidden character, so a name in this branch never needs
            ' the "&" prefix.
            Return Strings.Substitute(encoded, sIllegalCharacterMap)
         End If

         ' Token text already in the name is protected by escaping every "&". For example, "&pipe"
         ' becomes "&amppipe" and decodes back to "&pipe".
         If HasEncodedCharacters(name, True) OrElse (name.StartsWith("&") AndAlso IsDosDeviceDriverName(name.Substring(1))) Then
            ' Example: "&CON" becomes "&ampCON". DecodeName skips its device check for that name
            ' and turns "&amp" back into "&", giving "&CON" again.
            Return name.Replace("&", "&amp")
         End If

         ' Prefixing makes the name legal as a file name: "con" becomes "&con", and DecodeName
         ' strips the "&" again.
         If IsDosDeviceDriverName(name) Then
            Return "&" & name
         End If

         Return name
      End If
   End Function

   ''' <summary>
   ''' The extension is appended after encoding, so it is not itself encoded. A Nothing or empty
   ''' extension gives plain EncodeName.
   ''' </summary>
   Public Shared Function EncodeName(ByVal name As String, ByVal extension As String) As String
      If extension IsNot Nothing AndAlso extension.Length > 0 Then
         Return AppendExtension(EncodeName(name), extension)
      End If
      Return EncodeName(name)
   End Function


   ''' <summary>
   ''' Removes forbidden characters instead of encoding them, so the result cannot be decoded back
   ''' to the input.
   ''' </summary>
   Public Shared Function StripIllegalCharacters(ByVal name As String) As String
      Return Strings.Strip(name, sIllegalCharacterArray)
   End Function


   '######################################################################################################################################
   Public Shared Sub SplitNameAndPath(ByVal fullName As String, ByRef pathPart As String, ByRef namePart As String)
      ' The path part keeps its trailing separator, and one trailing separator on the input is
      ' ignored, so a folder path yields the folder's name. For "C:\a\b\", the last separator is
      ' at index 6, the end, so the search restarts at index 5 and finds index 4, giving namePart
      ' "b" and pathPart "C:\a\". Nothing gives two Nothing parts, and an empty string gives two
      ' empty parts.
      If fullName IsNot Nothing AndAlso fullName.Length > 0 Then
         Dim idx As Int32
         Dim trailing As Int32 = 0

         idx = fullName.LastIndexOf(Path.DirectorySeparatorChar)
         If idx = fullName.Length - 1 Then
            'ignore trailing separator
            trailing += 1
            idx = fullName.LastIndexOf(Path.DirectorySeparatorChar, fullName.Length - (trailing + 1))
         End If

         If idx < 0 Then
            namePart = fullName.Substring(0, fullName.Length - trailing)
            pathPart = String.Empty
         Else
            namePart = fullName.Substring(idx + 1, fullName.Length - (trailing + idx + 1))
            pathPart = fullName.Substring(0, idx + 1)
         End If

      ElseIf fullName Is Nothing Then
         pathPart = Nothing
         namePart = Nothing

      Else
         pathPart = String.Empty
         namePart = String.Empty
      End If
   End Sub


   ''' <summary>
   ''' Under VB string comparison a Nothing pathPart equals String.Empty, so it also returns
   ''' namePart unchanged. "C:\a" with "b.txt" gives "C:\a\b.txt".
   ''' </summary>
   Public Shared Function JoinNameAndPath(ByVal pathPart As String, ByVal namePart As String) As String
      If pathPart <> String.Empty Then
         Return EnsurePathSeaprator(pathPart) & namePart
      End If
      Return namePart
   End Function


   ''' <summary>
   ''' Empty or Nothing stays as it is, so no lone separator is produced. "C:\a" becomes "C:\a\".
   ''' </summary>
   Public Shared Function EnsurePathSeaprator(ByVal path As String) As String
      If path <> String.Empty AndAlso Not path.EndsWith(CStr(System.IO.Path.DirectorySeparatorChar)) Then
         Return path & CStr(System.IO.Path.DirectorySeparatorChar)
      End If
      Return path
   End Function


   Public Shared Function StripPathSeaprator(ByVal path As String) As String
      If path <> String.Empty AndAlso path.EndsWith(CStr(System.IO.Path.DirectorySeparatorChar)) Then
         Return Strings.TrimSuffix(path, CStr(System.IO.Path.DirectorySeparatorChar))
      End If
      Return path
   End Function


   ''' <summary>
   ''' Relies on SplitNameAndPath's trailing-separator handling, so "C:\a\b\" gives "b".
   ''' </summary>
   Public Shared Function GetName(ByVal fullName As String) As String
      Dim namePart As String = Nothing
      Dim pathPart As String = Nothing

      SplitNameAndPath(fullName, pathPart, namePart)
      Return namePart
   End Function


   Public Shared Function GetPath(ByVal fullName As String) As String
      Dim pathPart As String = Nothing
      Dim namePart As String = Nothing

      SplitNameAndPath(fullName, pathPart, namePart)
      Return pathPart
   End Function


   '######################################################################################################################################
   Public Shared Function GetExtension(ByVal fileName As String) As String
      ' Takes the text after the last dot. A dot at index 0 is not treated as a separator, so
      ' ".config" has no extension. "a.b.c" gives "c", "a." gives String.Empty, and Nothing gives
      ' Nothing.
      If Not fileName Is Nothing Then
         Dim idx As Int32 = fileName.LastIndexOf("."c)
         If idx > 0 Then
            Return fileName.Substring(idx + 1)
         End If
         Return String.Empty
      End If
   End Function


   ''' <summary>
   ''' Uses the same dot rule as GetExtension, so "a.b.c" gives "a.b", and a name with no dot after
   ''' index 0 comes back whole.
   ''' </summary>
   Public Shared Function TrimExtension(ByVal fileName As String) As String
      If Not fileName Is Nothing Then
         Dim idx As Int32 = fileName.LastIndexOf("."c)
         If idx > 0 Then
            Return fileName.Substring(0, idx)
         End If
         Return fileName
      End If
   End Function


   ''' <summary>
   ''' The extension is given without its dot. A Nothing or empty fileName yields Nothing, as the
   ''' function ends without Return. An empty extension leaves fileName unchanged.
   ''' </summary>
   Public Shared Function AppendExtension(ByVal fileName As String, ByVal extension As String) As String
      If fileName IsNot Nothing AndAlso fileName.Length > 0 Then
         If extension IsNot Nothing AndAlso extension.Length > 0 Then
            Return fileName & "." & extension
         End If
         Return fileName
      End If
   End Function


   ''' <summary>
   ''' "a.txt" with "log" gives "a.log". An empty extension only strips the old one.
   ''' </summary>
   Public Shared Function ReplaceExtension(ByVal fileName As String, ByVal extension As String) As String
      Return AppendExtension(TrimExtension(fileName), extension)
   End Function


   '######################################################################################################################################
   Public Shared Function GetLastWriteTime(ByVal fileName As String) As DateTime
      ' DateTime.MinValue stands for a missing file and for any exception raised while reading the
      ' time.
      Try
         If File.Exists(fileName) Then
            Return File.GetLastWriteTime(fileName)
         End If
         Return DateTime.MinValue
      Catch ex As Exception
         Return DateTime.MinValue
      End Try
   End Function


   ''' <summary>
   ''' Only the ReadOnly attribute is checked, not file system rights. A missing file or any
   ''' exception gives False.
   ''' </summary>
   Public Shared Function HasWriteAccess(ByVal fileName As String) As Boolean
      Try
         If File.Exists(fileName) Then
            Return (File.GetAttributes(fileName) And FileAttributes.ReadOnly) = 0
         End If
         Return False
      Catch ex As Exception
         Return False
      End Try
   End Function


   ''' <summary>
   ''' Keeps the root and the file name, then adds folders alternately from the end and the start
   ''' for as long as the result stays shorter than maxPathLength. For "C:\aa\bb\cc\dd\file.txt" (23
   ''' characters) with a limit of 20, the fallback is "C:\...\file.txt". Adding "dd" gives
   ''' "C:\...\dd\file.txt" (18). Adding "aa" would give 21, so the 18-character form is returned.
   ''' </summary>
   Public Shared Function ShortenPath(ByVal fileName As String, ByVal maxPathLength As Int32) As String
      If fileName.Length <= maxPathLength Then Return fileName

      Dim lastSeparator As Int32 = fileName.LastIndexOf(Path.DirectorySeparatorChar)
      ' With no separator after index 0 there is no folder to drop, so even a long name comes back
      ' unchanged.
      If lastSeparator <= 0 Then Return fileName

      Dim head As String
      Dim partCount As Int32
      Dim parts As String()
      Dim tail As String = fileName.Substring(lastSeparator + 1)
      Dim result As String = tail
      Dim candidate As String
      Dim rootLength As Int32

      ' The root is kept whole: three characters for a drive such as "C:\". For
      ' "\\srv\share\x\f.txt" it is everything up to the separator after the server, "\\srv\". Any
      ' other path has a root length of zero. The input has at least two characters here, since a
      ' separator was found after index 0.
      If fileName.Substring(1, 1) = ":" Then
         'drive root
         rootLength = 3
      ElseIf fileName.Substring(0, 2) = CStr(Path.DirectorySeparatorChar) & CStr(Path.DirectorySeparatorChar) Then
         'network share root
         rootLength = fileName.IndexOf(Path.DirectorySeparatorChar, 3) + 1
      End If

      head = fileName.Substring(0, rootLength)
      ' When the last separator lies inside the root, there are no folders between root and name
      ' to elide.
      If lastSeparator < rootLength Then Return head & tail

      ' This fully elided form is returned if no folder fits, even when it is itself longer than
      ' maxPathLength.
      result = head & "..." & CStr(Path.DirectorySeparatorChar) & tail

      parts = fileName.Substring(rootLength, lastSeparator - rootLength).Split("\"c)
      partCount = parts.Length
      candidate = result

      'alternately add folders from the end and the start until the path gets too long
      For i As Int32 = 0 To partCount - 1
         ' Even passes take folders from the end (i = 0 gives the last, i = 2 the one before it).
         ' Odd passes take them from the start (i = 1 gives parts(0), i = 3 gives parts(1)). So
         ' for n folders, all are placed after n passes, and the last pass drops the ellipsis.
         If i Mod 2 = 0 Then
            tail = parts(partCount - (i + 2) \ 2) & CStr(Path.DirectorySeparatorChar) & tail
         Else
            head = head & parts(i \ 2) & CStr(Path.DirectorySeparatorChar)
         End If

         If i < partCount - 1 Then
            candidate = head & "..." & CStr(Path.DirectorySeparatorChar) & tail
         Else
            candidate = head & tail
         End If

         ' The test is strictly less than, so a candidate exactly maxPathLength long is refused,
         ' while the check on the input accepts that length.
         If candidate.Length < maxPathLength Then
            result = candidate
         Else
            Return result
         End If
      Next

      Return result
   End Function


   '######################################################################################################################################
   Public Shared Function BrowseForFile(ByVal title As String, ByVal filter As String) As String
      ' Returns the chosen path, or Nothing when the dialog is not confirmed. Using disposes the
      ' dialog in both cases.
      Using dialog As New OpenFileDialog()
      dialog.Title = title
      dialog.Filter = filter

      If dialog.ShowDialog() = DialogResult.OK Then
         Return dialog.FileName
      End If
      End Using
   End Function


   Public Shared Function BrowseForFiles(ByVal title As String, ByVal filter As String) As String()
      Using dialog As New OpenFileDialog()
      dialog.Title = title
      dialog.Filter = filter
      dialog.Multiselect = True

      If dialog.ShowDialog() = DialogResult.OK Then
         Return dialog.FileNames
      End If
      End Using
   End Function


   '######################################################################################################################################
   Public Shared Function GetLocalPath() As String
      ' CodeBase is a file URI for the assembly holding this code. Uri.LocalPath turns it into a
      ' file-system path, and the result is that folder with a trailing separator.
      Dim codeBaseUri As New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
      Return EnsurePathSeaprator(Path.GetDirectoryName(codeBaseUri.LocalPath))
   End Function


   ''' <summary>
   ''' Checks the folders in the given order and returns the first combined path that exists, or
   ''' Nothing if none does.
   ''' </summary>
   Public Shared Function Find(ByVal name As String, ByVal ParamArray paths As String()) As String
      Dim candidate As String

      For Each searchPath As String In paths
         candidate = Path.Combine(searchPath, name)
         If File.Exists(candidate) Then Return candidate
      Next
   End Function


   Public Shared Function GetProgramFilesPath() As String
      ' The ProgramFiles(x86) environment variable is used when Runtime.Is64BitOperatingSystem
      ' holds and Environment.Application.Use64BitResources does not; otherwise the folder comes
      ' from SpecialFolder.ProgramFiles.
      If Runtime.Is64BitOperatingSystem AndAlso Not Environment.Application.Use64BitResources Then
         Return System.Environment.GetEnvironmentVariable("ProgramFiles(x86)")
      End If
      Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)
   End Function


   Public Shared Function GetProgramDataPath() As String
      Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
   End Function


   ''' <summary>
   ''' Resolves relation against fixedPath one segment at a time without touching the disk. Empty
   ''' and "." segments are skipped, ".." moves to the parent, and any other segment is appended.
   ''' "C:\a\b" with "..\c\.\d" goes to C:\a, then C:\a\c, then C:\a\c\d.
   ''' </summary>
   Public Shared Function GetRelativePath(ByVal fixedPath As String, ByVal relation As String) As String
      Dim dirInfo As New DirectoryInfo(fixedPath)
      Dim segments As String() = relation.Split(Path.DirectorySeparatorChar)

      For Each segment As String In segments
         If segment IsNot Nothing AndAlso segment.Length > 0 AndAlso segment <> "." Then
            If segment = ".." Then
               dirInfo = dirInfo.Parent
            Else
               dirInfo = New DirectoryInfo(dirInfo.FullName & CStr(Path.DirectorySeparatorChar) & segment)
            End If
         End If
      Next

      Return dirInfo.FullName
   End Function


   ''' <summary>
   ''' Inserts the ordinal before the extension: "report.txt" with 2 gives "report (2).txt", and
   ''' "report" gives "report (2)".
   ''' </summary>
   Public Shared Function FileNameOrdinalConvolver(ByVal fileName As String, ByVal ordinal As Int32) As String
      Dim baseName As String = TrimExtension(fileName)
      Dim extension As String = GetExtension(fileName)
      Return AppendExtension(String.Format("{0} ({1})", baseName, ordinal), extension)
   End Function


   '######################################################################################################################################
   Public Shared Function CheckFileAccess(ByVal path As String, ByVal desiredAccess As FileIOPermissionAccess) As Boolean
      ' If path is neither a file nor a folder, FileNotFoundException is raised. Otherwise a set
      ' holding only the requested FileIOPermission is tested against the current AppDomain's
      ' granted set. This is a code access security check, not a check of file system rights.
      If Not File.Exists(path) AndAlso Not Directory.Exists(path) Then Throw New FileNotFoundException

      Dim permissions As New PermissionSet(PermissionState.None)
      permissions.AddPermission(New FileIOPermission(desiredAccess, path))
      Return permissions.IsSubsetOf(AppDomain.CurrentDomain.PermissionSet)
   End Function


   ''' <summary>
   ''' The listing is fetched only to see whether it throws. A missing folder or any exception gives
   ''' False.
   ''' </summary>
   Public Shared Function CanListFiles(ByVal path As String) As Boolean
      Try
         If Directory.Exists(path) Then
            Dim dirInfo As New DirectoryInfo(path)
            Dim fileList As FileInfo() = dirInfo.GetFiles()
            Return True
         End If
         Return False
      Catch ex As Exception
         Return False
      End Try
   End Function


   ''' <summary>
   ''' Probes a folder by creating a file with a random name in it. The Finally block runs after the
   ''' Return in Try, closing and deleting the probe so nothing is left behind. When path names an
   ''' existing file, the function ends without Return and yields False.
   ''' </summary>
   Public Shared Function CanWriteFiles(ByVal path As String) As Boolean
      If Not File.Exists(path) Then
         Dim testFile As String
         Dim randomName As String = System.IO.Path.GetRandomFileName()
         testFile = System.IO.Path.Combine(path, randomName)

         Dim stream As Stream = Nothing
         Try
            stream = File.Create(testFile)
            Return True
         Catch ex As Exception
            Return False
         Finally
            If stream IsNot Nothing Then stream.Close()
            If File.Exists(testFile) Then File.Delete(testFile)
         End Try
      End If
   End Function


   '######################################################################################################################################
   Public Shared Function FileToBase64(ByVal fullName As String) As String
      Dim bytes As Byte() = My.Computer.FileSystem.ReadAllBytes(fullName)
      Return System.Convert.ToBase64String(bytes)
   End Function


   ''' <summary>
   ''' Decoding happens before writing, so invalid base64 raises FormatException and no file is
   ''' created. The bytes go to a new random name under tempPath, written without appending, and the
   ''' full path is returned.
   ''' </summary>
   Public Shared Function Base64ToFile(ByVal tempPath As String, ByVal b64 As String) As String
      Dim bytes As Byte()
      Dim fileName As String = Path.Combine(tempPath, Path.GetRandomFileName())
      bytes = System.Convert.FromBase64String(b64)
      My.Computer.FileSystem.WriteAllBytes(fileName, bytes, False)
      Return fileName
   End Function

End Class
