' Static helpers for file and folder work, locating data files, running external programs and
' storing object properties as XML. Data files are looked up in the user's roaming data folder
' first and in the Data folder beside the assembly second, and both the configuration file
' properties and the ImageMagick launcher rely on that lookup. The unique-file copy builds its
' target name through the numbering routine further down. The serializer and deserializer pick the
' same properties: public ones with a public setter and no custom attributes, each stored as an
' element named after the property.
Imports System.IO
Imports albefen.Mappetizer4ArcGIS.Core.Logging
Imports ESRI.ArcGIS
Imports Ionic.Zip
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports System.Xml

Namespace Helpers
    Public NotInheritable Class IOHelpers
        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, since every member is
        ''' Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Gets the encodings.</summary>
        Public Shared ReadOnly Property GetEncoding(encodeType As EncodingEnum) As Encoding
            Get
                ' EncodingAnsi maps to 7-bit ASCII, not a Windows code page. Encoding.UTF8 writes
                ' a byte order mark, and any value not listed falls back to it.
                Select Case encodeType
                    Case EncodingEnum.EncodingAnsi
                        Return Encoding.ASCII
                    Case EncodingEnum.EncodingUTf8
                        Return Encoding.UTF8
                    Case EncodingEnum.EncodingUTF8WithoutBOM
                        ' Passing False leaves out the byte order mark preamble.
                        Return New UTF8Encoding(False)
                    Case Else
                        Return Encoding.UTF8
                End Select
            End Get
        End Property

        Public Shared ReadOnly Property LocalAppDataPath() As String
            Get
                Return System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            End Get
        End Property

        ''' <summary>
        ''' Roaming application data folder, the first place GetUtilitiesPath searches.
        ''' </summary>
        Public Shared ReadOnly Property UserAppDataPath() As String
            Get
                Return System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            End Get
        End Property

        ''' <summary>Copies a file to the destination directory using a new, unique filename. Uniquness is based on the files created within the
        ''' destination directory. Returns the name of the new file.</summary>
        Public Shared Function CopyFileWithUniqueFilename(ByVal strFromPath As String, ByVal strToFolder As String, ByVal strPrefix As String) As String

            ' When the destination folder is missing, the source path comes back unchanged as a
            ' full path. Otherwise only the new file name is returned.
            If Not Directory.Exists(strToFolder) Then
                Return strFromPath
            End If

            ' The extension is lowercased and passed as the single suffix, so copying "Photo.JPG"
            ' with prefix "img" into a folder that already holds img0.jpg yields "img1.jpg". A
            ' file with no extension gives an empty suffix, and the new name then has no
            ' extension.
            Dim strExt As String = Path.GetExtension(strFromPath).ToLower

            Dim strToPath As String = IOHelpers.CreateUniqueFileName(strToFolder, strPrefix, strExt)
            ' File.Copy is called without overwrite, so it throws if the chosen name has appeared
            ' since the numbering check.
            File.Copy(strFromPath, strToPath)
            Return Path.GetFileName(strToPath)
        End Function

        ''' <summary>
        ''' A missing directory counts as empty, and only direct children are checked.
        ''' </summary>
        Public Shared Function DirectoryIsEmpty(ByVal directoryPath As String) As Boolean
            If Not Directory.Exists(directoryPath) Then
                Return True
            End If

            If Directory.GetFiles(directoryPath).Length > 0 Then
                Return False
            End If

            If Directory.GetDirectories(directoryPath).Length > 0 Then
                Return False
            End If

            Return True
        End Function

        Public Shared Function DeleteDirectory(ByVal targetDir As String) As Boolean
            ' The empty string goes into a ByRef parameter through a temporary, so any error
            ' message is discarded.
            Return DeleteDirectory(targetDir, String.Empty)
        End Function
        ''' <summary>
        ''' Deletes depth-first: files are set to Normal so read-only ones can be removed,
        ''' subfolders are handled recursively, and then the emptied folder is removed. Any
        ''' exception falls through to one recursive Directory.Delete attempt, and only that
        ''' attempt's error is reported.
        ''' </summary>
        Public Shared Function DeleteDirectory(ByVal targetDir As String, ByRef message As String) As Boolean
            Try
                Dim files As String() = Directory.GetFiles(targetDir)
                Dim dirs As String() = Directory.GetDirectories(targetDir)

                For Each filePath As String In files
                    File.SetAttributes(filePath, FileAttributes.Normal)
                    File.Delete(filePath)
                Next

                For Each dir As String In dirs
                    ' The recursive result is ignored. A subfolder that could not be removed makes
                    ' the non-recursive delete below throw, which triggers the fallback. A message
                    ' set by a failed inner call stays set even if the outer fallback succeeds.
                    IOHelpers.DeleteDirectory(dir, message)
                Next

                Directory.Delete(targetDir, False)
                Return True
            Catch ex As Exception
                Try
                    Directory.Delete(targetDir, True)
                    Return True
                Catch ex2 As Exception
                    message = ex2.Message
                    Return False
                End Try
            End Try
        End Function

        Public Shared Function UnzipDojoFile(ByVal zipFileString As String, _
                                        ByVal targetDir As String) As Boolean
            Return UnzipDojoFile(zipFileString, targetDir, String.Empty)
        End Function

        ''' <summary>
        ''' Extracts every entry whose name lacks ".uncompressed.", keeping its relative path under
        ''' targetDir and overwriting existing files. For example, "dojo/dojo.js" is extracted but
        ''' "dojo/dojo.js.uncompressed.js" is skipped. A failure returns False with the message, and
        ''' files extracted before it stay on disk.
        ''' </summary>
        Public Shared Function UnzipDojoFile(ByVal zipFileString As String, _
                                             ByVal targetDir As String, _
                                             ByRef message As String) As Boolean
            Try
                Using zip1 As ZipFile = ZipFile.Read(zipFileString)
                    For Each e As ZipEntry In zip1
                        If Not e.FileName.Contains(".uncompressed.") Then
                            e.Extract(targetDir, ExtractExistingFileAction.OverwriteSilently)
                        End If
                    Next
                End Using
                Return True
            Catch ex As Exception
                message = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Copys directory recursive.</summary>
        Public Shared Sub CopyDirectory(ByVal fromDirectory As String, ByVal toDirectory As String)
            ' The short form copies recursively with overwrite on.
            IOHelpers.CopyDirectory(fromDirectory, toDirectory, True, True)
        End Sub
        Public Shared Sub CopyDirectory(ByVal fromDirectory As String, ByVal toDirectory As String, ByVal overwrite As Boolean)
            IOHelpers.CopyDirectory(fromDirectory, toDirectory, overwrite, True)
        End Sub
        Public Shared Sub CopyDirectory(ByVal fromDirectory As String, ByVal toDirectory As String, ByVal overwrite As Boolean, ByVal rekursive As Boolean)
            If rekursive Then
                ' The recursive branch uses the VB file-system helper, which merges into an
                ' existing target rather than replacing it.
                My.Computer.FileSystem.CopyDirectory(fromDirectory, toDirectory, overwrite)
            Else
                Dim fromFileName As String = String.Empty
                Dim toFileName As String = String.Empty

                ' In the non-recursive branch, overwrite deletes the whole existing target,
                ' subfolders included, before copying. Only top-level files are copied, and
                ' subdirectories of the source are ignored.
                If Directory.Exists(toDirectory) And overwrite Then
                    Directory.Delete(toDirectory, True)
                End If
                If Not Directory.Exists(toDirectory) Then
                    Directory.CreateDirectory(toDirectory)
                End If
                For Each dateiName As String In Directory.GetFiles(fromDirectory)
                    fromFileName = dateiName
                    toFileName = Path.Combine(toDirectory, Path.GetFileName(dateiName))
                    ' No overwrite flag is passed here. With overwrite False and a file of the
                    ' same name already in the target, this throws.
                    File.Copy(fromFileName, toFileName)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Every invalid file-name character becomes "_". Path separators and colons are in that
        ''' set, so a full path such as "C:\a\b.txt" turns into "C__a_b.txt"; pass only a file name.
        ''' </summary>
        Public Shared Function CheckPathForInvalidChars(ByVal path As String) As String
            For Each invalidChar As String In IO.Path.GetInvalidFileNameChars
                path = path.Replace(invalidChar, "_")
            Next
            Return path
        End Function

        ''' <summary>
        ''' Tries Prefix0, Prefix1 and so on in PathName and stops at the first number not taken.
        ''' With suffixes, a number counts as taken if any suffix variant exists. For example,
        ''' prefix "map" with ".png" and ".pgw" moves on to map1 when map0.pgw exists. Only a single
        ''' suffix is appended to the result; with two or more, the bare numbered path is returned.
        ''' </summary>
        Public Shared Function CreateUniqueFileName(ByVal PathName As String, _
                                                    ByVal Prefix As String, _
                                                    ByVal ParamArray Suffixes As String()) As String
            Dim strFile As String = String.Empty

            Dim i As Integer = 0
            Dim fUnique As Boolean = True
            ' The flag is True while the current candidate collides with an existing file, so the
            ' loop runs until a free number is found.
            Do While fUnique
                strFile = IO.Path.Combine(PathName, Prefix & i)

                ' With no suffixes, only a file of the bare name blocks a number; a directory of
                ' that name does not.
                If UBound(Suffixes) = -1 Then
                    fUnique = False
                    If IO.File.Exists(strFile) Then fUnique = True : i += 1
                Else
                    For Each Suffix As String In Suffixes
                        fUnique = False
                        ' Adding the dot changes only the loop variable, not the array, so the
                        ' return step below adds the dot again.
                        If Not String.IsNullOrEmpty(Suffix) AndAlso Not Suffix.StartsWith(".") Then Suffix = "." & Suffix
                        If IO.File.Exists(strFile & Suffix) Then fUnique = True : i += 1 : Exit For
                    Next
                End If
            Loop

            If (UBound(Suffixes) = 0) Then
                ' A blank or whitespace-only single suffix returns the bare numbered path.
                If String.IsNullOrEmpty(Trim(Suffixes(0))) Then
                    Return strFile
                ElseIf Not Suffixes(0).StartsWith(".") Then
                    Return strFile & "." & Suffixes(0)
                Else
                    Return strFile & Suffixes(0)
                End If
            Else
                Return strFile
            End If
        End Function

        ''' <summary>
        ''' A user_addressmatch.xml override wins whenever it exists. Both names go through
        ''' GetUtilitiesPath, so either one can come from the user folder or from the assembly's
        ''' Data folder.
        ''' </summary>
        Public Shared ReadOnly Property AddressMatchFilePath() As String
            Get
                If IO.File.Exists(IOHelpers.GetUtilitiesPath("user_addressmatch.xml")) Then
                    Return IOHelpers.GetUtilitiesPath("user_addressmatch.xml")
                Else
                    Return IOHelpers.GetUtilitiesPath("addressmatch.xml")
                End If
            End Get
        End Property

        ''' <summary>
        ''' The caller chooses the user or default file. Nothing checks that it exists, so the user
        ''' path is returned even if the file is absent.
        ''' </summary>
        Public Shared ReadOnly Property DesignManagementFilePath(ByVal forUser As Boolean) As String
            Get
                If forUser Then
                    Return IOHelpers.GetUtilitiesPath("user_designmanagement.xml")
                Else
                    Return IOHelpers.GetUtilitiesPath("designmanagement.xml")
                End If
            End Get
        End Property

        Public Shared ReadOnly Property BasemapsFilePath(ByVal forUser As Boolean) As String
            Get
                If forUser Then
                    Return IOHelpers.GetUtilitiesPath("user_basemaps.xml")
                Else
                    Return IOHelpers.GetUtilitiesPath("basemaps.xml")
                End If
            End Get
        End Property


        ''' <summary>
        ''' Same override rule as the address-match file: user_language.xml is used only if it
        ''' exists.
        ''' </summary>
        Public Shared ReadOnly Property LanguageFilePath() As String
            Get
                If IO.File.Exists(IOHelpers.GetUtilitiesPath("user_language.xml")) Then
                    Return IOHelpers.GetUtilitiesPath("user_language.xml")
                Else
                    Return IOHelpers.GetUtilitiesPath("language.xml")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns False for a missing directory. On Windows, the answer comes from the directory's
        ''' access rules, not from trying a write.
        ''' </summary>
        Public Shared Function HasWriteAccess(ByVal path As String) As Boolean
            If Not Directory.Exists(path) Then
                Return False
            End If

            Dim di As DirectoryInfo = New DirectoryInfo(path)
            ' Mono has no access control lists: there a folder is writable unless it reads as read-only.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then Return Not di.Attributes.HasFlag(FileAttributes.ReadOnly)

            ' NOTE: MAKE SURE YOU ARE INCLUDING "System.Security.AccessControl" & "System.IO" !!!  
            Dim acl As DirectorySecurity = di.GetAccessControl()
            ' Explicit and inherited rules are read with SecurityIdentifier identities, so they
            ' compare directly with the user and group SIDs of the current Windows identity.
            Dim rules As AuthorizationRuleCollection = acl.GetAccessRules(True, True, GetType(SecurityIdentifier))
            Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()

            For Each rule As FileSystemAccessRule In rules
                ' Each rule's SID and type are written to the console before the user filter, so
                ' rules for other accounts are printed as well.
                Console.WriteLine(rule.IdentityReference.Value)
                Console.Write("Access Control Type: ")
                Console.WriteLine(IIf(rule.AccessControlType = AccessControlType.Allow, "Allow", "Deny"))

                ' Rules are checked in order, including inherited ones, and only those for the
                ' current user or one of its groups count. The first rule holding FullControl or
                ' WriteData decides: an allow rule returns True, a deny rule False.
                If Not (rule.IdentityReference.Equals(identity.User) OrElse identity.Groups.Contains(rule.IdentityReference)) Then Continue For
                ' FullControl is tested before WriteData. A rule holding either right decides the
                ' result even if a later rule would say otherwise.
                If (rule.FileSystemRights And FileSystemRights.FullControl) = FileSystemRights.FullControl Then
                    Return rule.AccessControlType = AccessControlType.Allow
                End If

                If (rule.FileSystemRights And FileSystemRights.WriteData) = FileSystemRights.WriteData Then
                    Return rule.AccessControlType = AccessControlType.Allow
                End If
            Next

            ' Reached when no rule for the user or its groups carries FullControl or WriteData.
            Return False
        End Function

#Region "Run Programs (with arguments)"
        Public Shared Sub RunImageMagick(ByVal strArguments As String)
            ' convert.exe is found under the "tools" folder resolved by GetUtilitiesPath, so a
            ' tools folder in the user data path takes precedence. The call waits for the program
            ' to exit.
            IOHelpers.RunProgram(System.IO.Path.Combine(IOHelpers.GetUtilitiesPath("tools"), "ImageMagick\convert.exe"), strArguments)
        End Sub
        Public Shared Sub RunImageMagick(ByVal strSource As String, ByVal strTarget As String, ByVal strArguments As String)
            ' Source and target are put in quotes after the options so paths with spaces stay
            ' single arguments. For example, "-resize 50%", a.png and b.jpg become: -resize 50%
            ' "a.png" "b.jpg". Quotes inside the paths are not escaped.
            IOHelpers.RunImageMagick(strArguments & " """ & strSource & """ """ & strTarget & """")
        End Sub

        Public Shared Sub RunProgram(ByVal programPath As String, ByVal arguments As String)
            IOHelpers.RunProgram(programPath, String.Empty, arguments, True)
        End Sub
        Public Shared Sub RunProgram(ByVal programPath As String, ByVal workingDirectory As String, ByVal arguments As String)
            IOHelpers.RunProgram(programPath, workingDirectory, arguments, True)
        End Sub
        ''' <summary>
        ''' Because UseShellExecute is False, programPath must be an executable, not a document, and
        ''' no window is shown. The exit code is never read. Without wait, the Process object is
        ''' neither closed nor returned.
        ''' </summary>
        Public Shared Sub RunProgram(ByVal programPath As String, ByVal workingDirectory As String, ByVal arguments As String, ByVal wait As Boolean)
            TraceFunctions.TraceInformation("program: " & programPath & " arguments: " & arguments & " workingdir: " & workingDirectory)

            Dim Process As New Process
            With Process
                ' External Process with external parameters
                .StartInfo.FileName = programPath

                ' An empty working directory leaves the child in the current process's working
                ' directory.
                If Not String.IsNullOrEmpty(workingDirectory) Then
                    .StartInfo.WorkingDirectory = workingDirectory
                End If

                .StartInfo.Arguments = arguments
                .StartInfo.CreateNoWindow = True
                .StartInfo.UseShellExecute = False
                .Start()
                If wait Then
                    .WaitForExit()
                    .Close()
                End If
            End With
        End Sub
#End Region


        ''' <summary>
        ''' Looks first in the roaming "albefen\&lt;software name&gt;\Data" folder and accepts a
        ''' file or directory there. Otherwise it returns the path in the Data folder beside the
        ''' executing assembly without checking that it exists.
        ''' </summary>
        Public Shared Function GetUtilitiesPath(ByVal fileName As String) As String
            Dim strUtilitiesPath As String = System.IO.Path.Combine(UserAppDataPath, "albefen")
            strUtilitiesPath = System.IO.Path.Combine(strUtilitiesPath, Constants.SoftwareName(False))
            strUtilitiesPath = System.IO.Path.Combine(strUtilitiesPath, "Data")

            If IOExists(System.IO.Path.Combine(strUtilitiesPath, fileName)) Then
                Return System.IO.Path.Combine(strUtilitiesPath, fileName)
            End If

            Dim codeBaseFileName As String = Reflection.Assembly.GetExecutingAssembly.CodeBase

            ' CodeBase is a file URI, so the path is taken from UriBuilder and unescaped, turning
            ' %20 back into spaces, before its directory is taken.
            strUtilitiesPath = System.IO.Path.Combine(IO.Path.GetDirectoryName(System.Uri.UnescapeDataString(New UriBuilder(codeBaseFileName).Path)), "Data")
            Return System.IO.Path.Combine(strUtilitiesPath, fileName)
        End Function

        Public Shared Function IOExists(ByVal ioPath As String) As Boolean
            If Directory.Exists(ioPath) Then
                Return True
            End If

            If File.Exists(ioPath) Then
                Return True
            End If

            Return False
        End Function

#Region "serialize/deserialize"
        ''' <summary>
        ''' Writes one element per eligible property, in the order GetProperties returns them.
        ''' Double values go through ToXmlString and all others through ToString. A Nothing value or
        ''' a throwing getter raises an exception that is caught, and an empty element is written
        ''' instead.
        ''' </summary>
        Public Shared Sub DoSerialize(ByVal serializeObject As Object, ByVal xmlWriter As XmlWriter)
            Dim info As Reflection.PropertyInfo() = serializeObject.[GetType]().GetProperties()
            For Each pi As System.Reflection.PropertyInfo In info
                ' Any custom attribute at all excludes a property, here and in DoDeSerialize
                ' alike.
                If (pi.GetSetMethod(False) IsNot Nothing) AndAlso (pi.GetCustomAttributes(True).Count = 0) Then
                    Try
                        Select Case pi.PropertyType.Name
                            Case "Double" : xmlWriter.WriteElementString(pi.Name, CDbl(pi.GetValue(serializeObject, Nothing)).ToXmlString)
                            Case Else : xmlWriter.WriteElementString(pi.Name, pi.GetValue(serializeObject, Nothing).ToString())
                        End Select
                    Catch ex As Exception
                        xmlWriter.WriteElementString(pi.Name, String.Empty)
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' Does nothing when the element is Nothing or has no children. For each eligible property,
        ''' the child element with the same name is read. A missing element, or one with nested
        ''' elements, leaves the property unchanged. Conversion errors are swallowed per property,
        ''' so one bad value does not stop the others.
        ''' </summary>
        Public Shared Sub DoDeSerialize(ByVal serializeObject As Object, ByVal inXElement As Xml.Linq.XElement)
            If (inXElement IsNot Nothing) AndAlso inXElement.HasElements Then
                For Each pi As System.Reflection.PropertyInfo In serializeObject.GetType.GetProperties()
                    If (pi.GetSetMethod(False) IsNot Nothing) AndAlso (pi.GetCustomAttributes(True).Count = 0) Then
                        Try
                            Dim xe As XElement = inXElement.Element(pi.Name)
                            If (xe IsNot Nothing) AndAlso Not xe.HasElements Then
                                Select Case pi.PropertyType.Name
                                    Case "String" : pi.SetValue(serializeObject, xe.Value, Nothing)
                                    ' Nullable properties report the type name "Nullable`1". An
                                    ' empty value sets Nothing, and other values are converted to
                                    ' the underlying type, so "42" fills an Integer? with 42. For
                                    ' a plain Boolean, an empty value makes ChangeType throw, and
                                    ' the property keeps its value.
                                    Case "Nullable", "Nullable`1", "Boolean"
                                        If xe.Value = String.Empty AndAlso Nullable.GetUnderlyingType(pi.PropertyType) IsNot Nothing Then
                                            pi.SetValue(serializeObject, Nothing, Nothing)
                                        Else
                                            pi.SetValue(serializeObject, Convert.ChangeType(xe.Value, If(Nullable.GetUnderlyingType(pi.PropertyType), pi.PropertyType)), Nothing)
                                        End If
                                    Case "Int32" : pi.SetValue(serializeObject, CInt(xe.Value), Nothing)
                                    Case "Int64" : pi.SetValue(serializeObject, CLng(xe.Value), Nothing)
                                    Case "Double" : pi.SetValue(serializeObject, ConvertHelpers.StringToDouble(xe.Value), Nothing)
                                    Case Else
                                        ' Enum types are recognised only by "Enum" in the type
                                        ' name, as with EncodingEnum. Enum.Parse accepts member
                                        ' names or numeric strings and is case-sensitive.
                                        If pi.PropertyType.Name.Contains("Enum") Then
                                            pi.SetValue(serializeObject, [Enum].Parse(pi.PropertyType, xe.Value), Nothing)
                                        Else
                                            ' Any other type gets Nothing for an empty value and
                                            ' the raw string otherwise; that succeeds only when
                                            ' the property accepts a String.
                                            If String.IsNullOrEmpty(xe.Value) Then
                                                pi.SetValue(serializeObject, Nothing, Nothing)
                                            Else
                                                pi.SetValue(serializeObject, xe.Value, Nothing)
                                            End If
                                        End If
                                End Select
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
        End Sub

#End Region

    End Class
End Namespace
