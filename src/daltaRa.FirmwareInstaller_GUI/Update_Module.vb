Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports System.Net

Module Update_Module
#Region " Declarations " 'Declarations '
    '//Keywords (Classification)
    Private Const KW_ As String = ""
    Private Const KW_DEFOBJOD As String = "DEFOBJOD"
    Private Const KW_CALDAT_0 As String = "CALDAT_0"
    Private Const KW_CALDAT_1 As String = "CALDAT_1"
    Private Const KW_CALDAT_2 As String = "CALDAT_2"
    Private Const KW_CALDAT_3 As String = "CALDAT_3"
    Private Const KW_CALDAT_4 As String = "CALDAT_4"
    Private Const KW_CALDAT_5 As String = "CALDAT_5"
    Private Const KW_CALDAT_6 As String = "CALDAT_6"
    Private Const KW_CALDAT_7 As String = "CALDAT_7"
    Private Const KW_CALDAT_8 As String = "CALDAT_8"
    Private Const KW_CALDAT_9 As String = "CALDAT_9"
    Private Const KW_CALVOL As String = "CALVOL"
    Private Const KW_CAPACITY As String = "CAPACITY"
    Private Const KW_DEFCAPOD As String = "DEFCAPOD"
    Private Const KW_DEFCAPTHICKNESS As String = "DEFCAPTHICKNESS"
    Private Const KW_CANBARCODE As String = "CANBARCODE"
    Private Const KW_CLASS As String = "CLASS"
    Private Const KW_COEFF As String = "COEFF"
    Private Const KW_COL As String = "COL"
    Private Const KW_COLOR As String = "COLOR"
    Private Const KW_DEFOBJHEIGHT As String = "DEFOBJHEIGHT"
    Private Const KW_DEFOBJVOLID As String = "DEFOBJVOLID"
    Private Const KW_DEFOBJVOLHEIGHT As String = "DEFOBJVOLHEIGHT"
    Private Const KW_REORDER As String = "REORDER"
    Private Const KW_DEFNEEDLEOFFSET As String = "DEFNEEDLEOFFSET"
    Private Const KW_TUBEDETECTOFFSET As String = "TUBEDETECTOFFSET"
    Private Const KW_DESC As String = "DESC"
    Private Const KW_DESCRIPTION As String = "DESCRIPTION"
    Private Const KW_DEST As String = "DEST"
    Private Const KW_DETAILS As String = "DETAILS"
    Private Const KW_WIDTH As String = "WIDTH"
    Private Const KW_HEIGHT As String = "HEIGHT"
    Private Const KW_LENGTH As String = "LENGTH"
    Private Const KW_END As String = "*END"
    Private Const KW_FIRST As String = "FIRST"
    Private Const KW_ICON As String = "ICON"
    Private Const KW_ID As String = "ID"
    Private Const KW_LAST As String = "LAST"
    Private Const KW_TOOL_LENGTH As String = "TOOLLENGTH"
    Private Const KW_LOAD_ONCE As String = "LOADONCE"
    Private Const KW_MATSPAN As String = "MATSPAN"
    Private Const KW_MATID As String = "MATID"
    Private Const KW_MATSEC As String = "MATSEC"
    Private Const KW_NAME As String = "NAME"
    Private Const KW_NEEDLE_LENGTH As String = "NEEDLELENGTH"
    Private Const KW_NEEDLE_ID As String = "NEEDLEID"
    Private Const KW_OFFSETX As String = "OFFSETX"
    Private Const KW_OFFSETY As String = "OFFSETY"
    Private Const KW_OFFSETZ As String = "OFFSETZ"
    Private Const KW_TAGOFFSETS As String = "TAGOFFSETS"
    Private Const KW_PARAM As String = "PAR"
    Private Const KW_PICKUP_Z As String = "PICKUPZ"
    Private Const KW_PLUNGER_COEFFICIENT As String = "PLUNGERCOEFFICIENT"
    Private Const KW_PREVIOUS_COEFFICIENT As String = "PREVIOUSCOEFFICIENT"
    Private Const KW_PCYCLES As String = "PCYCLES"
    Private Const KW_PLEN As String = "PLEN"
    Private Const KW_PLUNGER_LENGTH As String = "PLUNGERLENGTH"
    Private Const KW_RACK_ID As String = "RACKID"
    Private Const KW_RCLASS As String = "RCLASS"
    Private Const KW_REG As String = "REG"
    Private Const KW_REG_BY As String = "REGBY"
    Private Const KW_RTYPE As String = "RTYPE"
    Private Const KW_SIGNATURE As String = "SIGNATURE"
    Private Const KW_SERIAL_NO As String = "SERIALNO"
    Private Const KW_SOURCE As String = "SOURCE"
    Private Const KW_START As String = "*START"
    Private Const KW_TOOL_ID As String = "TOOLID"
    Private Const KW_TUBE As String = "TUBE"
    Private Const KW_TUBES As String = "TUBES"
    Private Const KW_TYPE As String = "TYPE"
    Private Const KW_UREG As String = "UREG"
    Private Const KW_UREG_BY As String = "UREGBY"
    Private Const KW_VERSION As String = "VERSION"
    Private Const KW_XCYCLES As String = "XCYCLES"
    Private Const KW_XYCORD As String = "XYCORD"

    Private Const KW_PDEPTH = "DEFPIERCEDEPTH"
    Private Const KW_NEXTEND = "DEFNEEDLEEXTEND"
    Private Const KW_MAX_VOLUME = "MAXIMUMVOLUME"
    Private Const KW_ISVISIBLE = "ISVISIBLE"
    Private Const KW_TARGET_OD As String = "Targetheight"
    Private Const KW_TARGET_HEIGHT As String = "TargetHeight"
    Private Const KW_PIERCER_DEPTH = "PiercerDepth:"
    Private Const KW_NEEDLE_OFFSET = "NeedleOffset"

    Private NewFiles3 As New Dictionary(Of String, String)
    Enum eUpdateType
        All
        Selected
    End Enum
    Public UpdateType As eUpdateType = eUpdateType.All
    Public text As List(Of UpdateData)


    Function DriveType(DriveLetter As String) As DriveType
        Dim DType As DriveType = IO.DriveType.Unknown
        Try
            DType = My.Computer.FileSystem.GetDriveInfo(IO.Path.GetPathRoot(DriveLetter)).DriveType
        Catch ex As Exception
            DType = IO.DriveType.Unknown
        End Try
        Return DType
    End Function
    Function Read_file(ByVal SelectedTool As String, Property1 As String) As String
        Dim file = New FileInfo(SelectedTool)
        Dim ext As String = IO.Path.GetExtension(file.FullName)

        Dim Prop_Ans As String = Nothing
        Select Case ext
            Case ".tcls"
                Prop_Ans = ImportToolClass(file, Property1)
            Case ".rcls"
                Prop_Ans = ImportRackClass(file, Property1)
        End Select

        Return Prop_Ans
    End Function
#End Region

#Region "SelectAll"
    Public Property UpdateReadData As List(Of UpdateData)
        Get
            Return text
        End Get
        Set(value As List(Of UpdateData))
            text = value
        End Set
    End Property
    Public Function DownloadFileDetails_JSON(resource As String, ClassID As Integer) As List(Of UpdateData)
        Dim FilesInstalled As New List(Of String)
        Dim lst As New List(Of UpdateData)
        Dim cont As New WebClient

        '=============================================================================
        Dim strm As Stream = cont.OpenRead(String.Format("{0}s/{1}", My.Settings.UpdateServer, resource))
        Dim Response As String = New IO.StreamReader(strm).ReadLine()
        '*******************************************************
        'Reads the text file present in the folder
        Dim InstalledPath = IO.Path.Combine(daltaRaSpecialFolders.UpdatesFolder_Installed, resource & ".txt")

        Dim runner As IO.StreamReader = New IO.StreamReader(InstalledPath)
        Dim s As String
        Do
            s = NextLine(runner)
            If Not IsNothing(s) Then FilesInstalled.Add(s)
        Loop Until s Is Nothing

        runner.Close()
        runner = Nothing
        '*******************************************************
        Dim data1 As New UpdateData
        Dim jLevel1 As JArray = JArray.Parse(Response)
        Dim counter As Integer = 0
        Dim FileName As String
        Dim jLevel2 As JArray = JArray.Parse(Response)
        For i = 0 To jLevel1.Count - 1
            If Not CBool(jLevel1(i)("archived")) Then
                jLevel2 = jLevel1(i)("files")
                For j = 0 To jLevel2.Count - 1

                    FileName = CStr(IO.Path.GetFileNameWithoutExtension(jLevel2(j)("fileName")))
                    If FilesInstalled.Contains(FileName) = False Then
                        counter = counter + 1
                        Main.DownloadDetails_Holder.AuxText = String.Format("Found: {0}", counter)
                        Main.DownloadDetails_Holder.Refresh()
                        data1 = Nothing
                        data1 = New UpdateData
                        data1.ClassID = ClassID
                        data1.ListID = counter
                        data1.DownloadURL = jLevel2(j)("downloadUrl")
                        data1.HashString = CStr(jLevel2(j)("hash"))
                        data1.Title = jLevel1(i)("title")
                        data1.Detail = jLevel1(i)("detail")
                        data1.DoUpdate = True
                        data1.IsBitmap = False
                        data1.InstallDir = GetInstallDir(data1.Detail)
                        lst.Add(data1)
                    End If
                Next

            End If
        Next
        Return lst
    End Function

    Public Function DownloadFiles_JSON(resource As String, Local_Path_Available As String, ClassID As Integer, Optional checkOnly As Boolean = False) As DownloadDetails
        Dim FilesInstalled As New List(Of String)
        Dim FilesDownloaded As New DownloadDetails
        Dim cont As New WebClient

        Dim strm As Stream = cont.OpenRead(String.Format("{0}s/{1}", My.Settings.UpdateServer, resource))
        Dim Response As String = New IO.StreamReader(strm).ReadLine()
        '=============================================================================
        If Response Is Nothing Then
            FilesDownloaded.Count = 0
            Return FilesDownloaded
        End If
        '*******************************************************
        'Reads the text file present in the folder
        Dim InstalledPath = IO.Path.Combine(daltaRaSpecialFolders.UpdatesFolder_Installed, resource & ".txt")

        Dim runner As IO.StreamReader = New IO.StreamReader(InstalledPath)
        Dim s As String
        Do
            s = NextLine(runner)
            If Not IsNothing(s) Then FilesInstalled.Add(s)

        Loop Until s Is Nothing

        runner.Close()
        runner = Nothing
        '*******************************************************

        '-------------------------------------------------------
        UpdateReadData = New List(Of UpdateData)
        Dim data1 As New UpdateData
        Dim jLevel1 As JArray = JArray.Parse(Response)
        Dim counter As Integer = 0
        Dim counter2 As Integer = 0
        Dim fileSize As Long = 0
        Dim FileName As String
        Dim jLevel2 As JArray = JArray.Parse(Response)
        Dim downloadURL As String, hash As String
        Dim Local_Path_DEST As String, Local_Path_File As String
        Dim directoryToCreate As String = String.Empty
        Dim FullPath As String = String.Empty
        Dim LogText As String = String.Empty
        Dim FileType As String
        Dim Tcounter As Integer = 0
        '-----------
        For i = 0 To jLevel1.Count - 1
            If Not CBool(jLevel1(i)("archived")) Then
                jLevel2 = jLevel1(i)("files")
                For j = 0 To jLevel2.Count - 1

                    FileName = CStr(IO.Path.GetFileNameWithoutExtension(jLevel2(j)("fileName")))
                    If FilesInstalled.Contains(FileName) = False Then Tcounter = Tcounter + 1
                Next
            End If
        Next
        Dim tc As Integer = 0
        '-----------
        Try
            If Not IsNothing(jLevel1) Then
                For i = 0 To jLevel1.Count - 1
                    If Not CBool(jLevel1(i)("archived")) Then
                        jLevel2 = jLevel1(i)("files")
                        For j = 0 To jLevel2.Count - 1
                            tc = tc + 1

                            If Tcounter > 0 Then Main.progressBar.Width = tc / Tcounter * Main.progressBar_Holder.Width
                            Main.progressBar_Holder.Refresh()


                            downloadURL = CStr(jLevel2(j)("downloadUrl"))
                            hash = CStr(jLevel2(j)("hash"))
                            FileType = IO.Path.GetFileName(downloadURL)
                            FileName = CStr(IO.Path.GetFileNameWithoutExtension(downloadURL))
                            If FilesInstalled.Contains(FileName) = False Then

                                If FileType.ToUpper.Contains(".BMP") Then
                                    Local_Path_DEST = IO.Path.Combine(daltaRaSpecialFolders.UpdatesFolder_Graphics)
                                    Local_Path_File = IO.Path.Combine(Local_Path_DEST, FileType)
                                    '=============================
                                    If Not File.Exists(Local_Path_File) Then
                                        If checkOnly Then
                                            fileSize = fileSize + GetFileSize(downloadURL)
                                            counter = counter + 1
                                        Else
                                            LogText = String.Format("Downloading Graphics file: {0}", FileType)
                                            Main.pnlDownloadDetails.Text = LogText
                                            Main.DownloadDetails_Holder.Refresh()

                                            '' Download File
                                            Dim tries As Integer = 0
Again:
                                            tries = tries + 1
                                            If tries > 1 Then
                                                Main.pnlDownloadDetails.Text = LogText & String.Format("(Attempt {0}", tries)
                                            End If
                                            If File.Exists(Local_Path_File) Then
                                                System.IO.File.Delete(Local_Path_File)
                                            End If

                                            DownloadFile(downloadURL, daltaRaSpecialFolders.UpdatesFolder_Graphics)
                                            If ReturnHash(Local_Path_File).ToUpper = hash.ToUpper Then
                                                counter2 = counter2 + 1
                                                Main.DownloadDetails_Holder.AuxText = String.Format("{0} of {1}", tc, Tcounter)
                                            Else
                                                If tries = 4 Then
                                                    If File.Exists(Local_Path_File) Then File.Delete(Local_Path_File)
                                                    FrmDialog.DisplayMessage(String.Format("An error occured while downloading graphics file: {0}", IO.Path.GetFileName(downloadURL)), "OK", Nothing, "Downloaded file appears to be corrupted")
                                                    FrmDialog.ShowDialog()
                                                Else
                                                    GoTo Again
                                                End If

                                            End If
                                        End If
                                        Main.pnlDownloadDetails.Text = String.Empty
                                        Main.DownloadDetails_Holder.Refresh()
                                    End If
                                    '=============================
                                Else
                                    If UpdateType = eUpdateType.Selected Then
                                        counter = counter + 1
                                        Main.DownloadDetails_Holder.AuxText = String.Format("Found: {0}", counter)
                                        Main.DownloadDetails_Holder.Refresh()
                                        data1 = ListedUpdate(ClassID, counter, downloadURL, jLevel1(i), hash)
                                        data1.DoUpdate = True
                                        data1.IsBitmap = False
                                        UpdateReadData.Add(data1)
                                    ElseIf UpdateType = eUpdateType.All Then
                                        ' The folder is named as the class, the name Install takes it by.
                                        directoryToCreate = IO.Path.Combine(daltaRaSpecialFolders.UpdatesFolder_Available, CType(ClassID, UpdateClasses).ToString)
                                        FullPath = IO.Path.Combine(directoryToCreate, FileType)

                                        '========================= 
                                        If Not File.Exists(FullPath) Then
                                            If checkOnly Then
                                                Dim downloadFileSize As Long = 0
                                                downloadFileSize = downloadFileSize + GetFileSize(downloadURL)
                                                Console.WriteLine(String.Format("{0} ({1}KB)", downloadURL, Math.Round(downloadFileSize / 1024)))

                                                fileSize = fileSize + downloadFileSize
                                                counter = counter + 1
                                            Else

                                                Update_Module.DownloadFile(downloadURL, directoryToCreate)
                                                If ReturnHash(FullPath).ToUpper = hash.ToUpper Then
                                                    counter2 = counter2 + 1
                                                    ' Listed as in Selected mode, so the class list shows what was downloaded.
                                                    UpdateReadData.Add(ListedUpdate(ClassID, counter2, downloadURL, jLevel1(i), hash))
                                                    Main.DownloadDetails_Holder.AuxText = String.Format("{0} of {1}", tc, Tcounter)
                                                    Main.DownloadDetails_Holder.Refresh()
                                                ElseIf File.Exists(FullPath) Then
                                                    File.Delete(FullPath)
                                                End If

                                            End If
                                        End If
                                        '=========================
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            FrmDialog.DisplayMessage(String.Format("An error occured while downloading updates: {0}", resource), "OK", Nothing, ex.Message)
            FrmDialog.ShowDialog()
        End Try
        FilesInstalled.Clear()
        FilesInstalled = Nothing

        If checkOnly Then
            FilesDownloaded.Count = counter
            FilesDownloaded.DownloadSize = fileSize
        ElseIf UpdateType = eUpdateType.Selected Then
            ' Selected mode lists the updates found for the user to choose from.
            FilesDownloaded.Count = counter
        Else
            FilesDownloaded.Count = counter2
        End If


        Return FilesDownloaded
    End Function


    Private Function GetFileSize(downloadUrl As String) As Long
        Dim lLenght As Long = 0
        Using client As New WebClient()
            Try
                Dim strm As Stream = client.OpenRead(downloadUrl)
                Dim reader As New StreamReader(strm)
                Console.WriteLine(reader.ReadToEnd())
                If Not IsNothing(strm) Then lLenght = Convert.ToInt64(client.ResponseHeaders("Content-Length"))
                reader.Close()
                reader.Dispose()
                strm.Close()
                strm.Dispose()

            Catch ex As Exception
                Console.Write(ex.Message)
            End Try
        End Using
        Return lLenght
    End Function
    Private Function GetInstallDir(ByRef details As String) As String
        Dim returnDir As String = String.Empty
        If details.Contains("[//") And details.Contains("//]") Then
            returnDir = SysTools.GetSplit(1, details, "[//", False)
            returnDir = SysTools.GetSplit(0, returnDir, "//]", False)
            details = details.Replace(String.Format("[//{0}//]", returnDir), "")
        End If
        Return returnDir
    End Function
#End Region

#Region "Main"
    ''' <summary>
    ''' An update of the server's list (its title and detail) as the class list shows it.
    ''' </summary>
    Private Function ListedUpdate(ClassID As Integer, listID As Integer, downloadURL As String, item As JToken, hash As String) As UpdateData
        Dim data1 As New UpdateData
        data1.ClassID = ClassID
        data1.ListID = listID
        data1.DownloadURL = downloadURL
        data1.Title = item("title")
        data1.Detail = item("detail")
        data1.HashString = hash
        data1.InstallDir = GetInstallDir(data1.Detail)
        Return data1
    End Function

    Public Function DownloadFile(download_Url As String, SaveToFolder As String) As Boolean
        Dim filename As String = Path.GetFileName(download_Url)
        If (Not Directory.Exists(SaveToFolder)) Then Directory.CreateDirectory(SaveToFolder)
        If File.Exists(IO.Path.Combine(SaveToFolder, filename)) Then Return True

        Dim Down_Cont As New WebClient
        Try
            Down_Cont.DownloadFile(download_Url, Path.Combine(SaveToFolder, filename))
            If File.Exists(IO.Path.Combine(SaveToFolder, filename)) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Console.WriteLine("Error downloading file: " & download_Url)
            GoTo N
        End Try
N:
        Return False
    End Function
#End Region

#Region "For JSON files"

    Function New_version_string(f1 As String, f2 As String) As Boolean
        Dim fnew As String() = Parser_in(f1)
        Dim fold As String() = Parser_in(f2)

        If fnew(0).Equals(fold(0)) Then
            If fnew(1).Equals(fold(1)) Then
                If fnew(2).Equals(fold(2)) Then
                    If String.CompareOrdinal(fnew(3), fold(3)) > 0 Then
                        Return True
                    Else
                        Return False
                    End If

                ElseIf String.CompareOrdinal(fnew(2), fold(2)) > 0 Then
                    Return True
                Else
                    Return False
                End If

            Else
                Return False
            End If
        Else
            Return False
        End If


    End Function
    Function Parser_in(name As String) As String()
        Dim temps As New StringBuilder
        Dim output As String() = {vbNullString, vbNullString, vbNullString, vbNullString, vbNullString}
        Dim name_raw = name.ToCharArray

        Dim Counter = 0
        For Each Ci In name_raw
            If IsNumeric(Ci) Then
                Counter += 1

                temps.Append(Ci)
            Else
                Dim p = Counter - 2


            End If

        Next
        temps.Clear()
        For i = 0 To 1
            temps.Append(name_raw(i))
        Next
        Dim day = temps.ToString
        temps.Clear()
        For i = 3 To 6
            temps.Append(name_raw(i))
        Next
        Dim month = temps.ToString
        temps.Clear()
        For i = 8 To 9
            temps.Append(name_raw(i))
        Next
        Dim Year = temps.ToString
        temps.Clear()
        For i = 11 To 12
            temps.Append(name_raw(i))
        Next
        Dim version = temps.ToString
        temps.Clear()


        output(0) = day
        output(1) = month
        output(2) = Year
        output(3) = version

        Return output
    End Function
    Function ReturnHash(file_name As String) As String
        ' Create a FileInfo object for the file
        Dim fi As New FileInfo(file_name)
        ' Create an instance of the Sha256 class

        Dim mySHA256 As SHA256 = SHA256.Create()


        ' Create a fileStream for the file.
        Dim fileStream As FileStream = fi.Open(FileMode.Open)
        ' Be sure it's positioned to the beginning of the stream.
        fileStream.Position = 0
        ' Compute the hash of the fileStream.
        Dim hashValue As Byte() = mySHA256.ComputeHash(fileStream)
        ' Write the name of the file to the Console.
        Console.WriteLine("  {0} :  {1} ", fi.Name, BitConverter.ToString(hashValue).Replace("-", String.Empty))
        ' Close the file.
        fileStream.Close()
        Return BitConverter.ToString(hashValue).Replace("-", String.Empty)

    End Function

    Public Function AccessoryClass(fileInfo As FileInfo, Proper As String) As String
        Dim startLooking As Boolean = False
        Dim waiting As Boolean = True
        Dim inSection As Boolean = False

        Dim filePath As String = fileInfo.FullName
        Using textReader As IO.StreamReader = New IO.StreamReader(filePath)
            Dim strLine As String = textReader.ReadLine()

            While Not (strLine Is Nothing)

                '1 == get next line
                strLine = NextLine(textReader)
                If strLine Is Nothing Then Exit While


                '2 == is the string empty, null or "null"?
                If strLine = "null" Then Return "0"
                If strLine.Length = 0 Then Continue While

                '3 == does the line start with "";""
                If strLine.StartsWith(";") Then Continue While

                '3.1 == which section are we in?
                Dim sectionName As String

                sectionName = String.Empty
                If strLine.StartsWith("[") Then
                    sectionName = GetSectionName(strLine)
                    If sectionName.ToUpper = "ACCESSORYCLASS" Then
                        inSection = True
                    End If
                End If
                Dim keyword1 As String = GetKeyword(strLine)
                Dim value1 As String = GetValue(strLine).Trim


                If keyword1.ToUpper = KW_END Then Return "0"

                If waiting Then
                    If Proper = keyword1 Then
                        Return value1
                    End If
                End If


                If inSection Then
                    Select Case keyword1.ToUpper


                        Case KW_SIGNATURE
                            Return keyword1.ToString

                        Case KW_ID
                            Return value1
                        Case KW_TYPE
                            Return value1
                    End Select
                End If
                If startLooking = True Then
                    Return "0"
                End If


            End While
        End Using
        Return "0"

    End Function
    Public Function SubToolClass(fileInfo As FileInfo, Proper As String) As String
        Dim startLooking As Boolean = False
        Dim waiting As Boolean = True
        Dim inSection As Boolean = False

        Dim filePath As String = fileInfo.FullName
        Using textReader As IO.StreamReader = New IO.StreamReader(filePath)
            Dim strLine As String = textReader.ReadLine()

            While Not (strLine Is Nothing)

                '1 == get next line
                strLine = NextLine(textReader)
                If strLine Is Nothing Then Exit While


                '2 == is the string empty, null or "null"?
                If strLine = "null" Then Return "0"
                If strLine.Length = 0 Then Continue While

                '3 == does the line start with "";""
                If strLine.StartsWith(";") Then Continue While

                '3.1 == which section are we in?
                Dim sectionName As String

                sectionName = String.Empty
                If strLine.StartsWith("[") Then
                    sectionName = GetSectionName(strLine)
                    If sectionName.ToUpper = "SUBTOOLCLASS" Then
                        inSection = True
                    End If
                End If
                Dim keyword1 As String = GetKeyword(strLine)
                Dim value1 As String = GetValue(strLine).Trim


                If keyword1.ToUpper = KW_END Then Return "0"

                If waiting Then
                    If Proper = keyword1 Then
                        Return value1
                    End If
                End If


                If inSection Then
                    Select Case keyword1.ToUpper


                        Case KW_SIGNATURE
                            Return keyword1.ToString

                        Case KW_ID
                            Return value1
                        Case KW_TYPE
                            Return value1
                    End Select
                End If
                If startLooking = True Then
                    Return "0"
                End If


            End While
        End Using
        Return "0"

    End Function
    Public Function ImportRackClass(fileInfo As FileInfo, Proper As String) As String
        Dim startLooking As Boolean = False
        Dim waiting As Boolean = True
        Dim inSection As Boolean = False

        Dim filePath As String = fileInfo.FullName
        Using textReader As IO.StreamReader = New IO.StreamReader(filePath)
            Dim strLine As String = textReader.ReadLine()

            While Not (strLine Is Nothing)

                '1 == get next line
                strLine = NextLine(textReader)
                If strLine Is Nothing Then Exit While


                '2 == is the string empty, null or "null"?
                If strLine = "null" Then Return "0"
                If strLine.Length = 0 Then Continue While

                '3 == does the line start with "";""
                If strLine.StartsWith(";") Then Continue While

                '3.1 == which section are we in?
                Dim sectionName As String

                sectionName = String.Empty
                If strLine.StartsWith("[") Then
                    sectionName = GetSectionName(strLine)
                    If sectionName.ToUpper = "RACKCLASS" Then
                        inSection = True
                    End If
                End If
                Dim keyword1 As String = GetKeyword(strLine)
                Dim value1 As String = GetValue(strLine).Trim


                If keyword1.ToUpper = KW_END Then Return "0"

                If waiting Then
                    If Proper = keyword1 Then
                        Return value1
                    End If
                End If


                If inSection Then
                    Select Case keyword1.ToUpper


                        Case KW_SIGNATURE
                            Return keyword1.ToString

                        Case KW_ID
                            Return value1
                        Case KW_TYPE
                            Return value1
                    End Select
                End If
                If startLooking = True Then
                    Return "0"
                End If


            End While
        End Using
        Return "0"

    End Function
    Public Function ImportToolClass(fileInfo As FileInfo, Proper As String) As String
        Dim startLooking As Boolean = False
        Dim waiting As Boolean = True
        Dim inSection As Boolean = False

        Dim filePath As String = fileInfo.FullName
        Using textReader As IO.StreamReader = New IO.StreamReader(filePath)
            Dim strLine As String = textReader.ReadLine()

            While Not (strLine Is Nothing)

                '1 == get next line
                strLine = NextLine(textReader)
                If strLine Is Nothing Then Exit While


                '2 == is the string empty, null or "null"?
                If strLine = "null" Then Return "0"
                If strLine.Length = 0 Then Continue While

                '3 == does the line start with "";""
                If strLine.StartsWith(";") Then Continue While

                '3.1 == which section are we in?
                Dim sectionName As String

                sectionName = String.Empty
                If strLine.StartsWith("[") Then
                    sectionName = GetSectionName(strLine)
                    If sectionName.ToUpper = "TOOLCLASS" Then
                        inSection = True
                    End If
                End If
                Dim keyword1 As String = GetKeyword(strLine)
                Dim value1 As String = GetValue(strLine).Trim


                If keyword1.ToUpper = KW_END Then Return "0"

                If waiting Then
                    If Proper = keyword1 Then
                        Return value1
                    End If
                End If


                If inSection Then
                    Select Case keyword1.ToUpper


                        Case KW_SIGNATURE
                            Return keyword1.ToString

                        Case KW_ID
                            Return value1
                        Case KW_TYPE
                            Return value1
                    End Select
                End If
                If startLooking = True Then
                    Return "0"
                End If


            End While
        End Using
        Return "0"

    End Function


#End Region
#Region "FileReading" 'File Reading '

#Disable Warning

    Public Function GetSectionName(ByVal line As String) As String
        Dim name As String = String.Empty
        If line.StartsWith("[") = False Then
            Return String.Empty
        Else
            name = line.Trim("[").Trim("]").Trim
        End If
        Return name
    End Function
    Public Function GetKeyword(ByVal line As String) As String
        Return GetKeyword(line, "=")
    End Function
    Public Function GetKeyword(ByVal line As String, ByVal delimiter As Char) As String
        Return line.Split(delimiter)(0).Trim
    End Function
    Public Function GetValue(ByVal line As String) As String
        Return GetValue(line, "=")
    End Function
    Public Function GetValue(ByVal line As String, ByVal delimiter As Char) As String
        Dim elements() As String = line.Split(delimiter)
        If elements.Length < 2 Then
            Return String.Empty
        ElseIf elements.Length = 2 Then
            Return elements(1).TrimStart()
        Else
            Dim value As String = String.Empty
            For index As Integer = 1 To elements.Length - 1
                If value.Length > 0 Then
                    value = value & ":"
                End If
                value = value & elements(index)
            Next
            Return value.TrimStart
        End If
    End Function


    Public Function NextLine(ByRef sr As IO.StreamReader) As String
        Return sr.ReadLine
    End Function
    Public Function ParseBoolean(ByVal values As String) As Boolean
        Return CBool(values.Trim)
    End Function

    Public Function ParseInteger(ByVal values As String) As Integer
        Return ParseInteger(values, 0)
    End Function
    Public Function ParseInteger(ByVal values As String, ByVal index As Integer) As Integer
        If String.IsNullOrEmpty(values) Then
            Return 0
        Else
            Dim value As Integer = 0
            Dim elements() As String = values.Split(",")
            If index < elements.Length Then
                value = Convert.ToInt32(elements(index))
            End If
            Return value
        End If
    End Function
    Public Function ParseSingle(ByVal values As String) As Single
        Dim value As String = values.Trim
        If String.IsNullOrEmpty(value) Then
            Return 0.0F
        ElseIf value = "#" Then
            Return 0.0F
        Else
            Return Convert.ToSingle(value)
        End If
    End Function
    Public Function ParseSingle(ByVal values As String, ByVal index As Integer) As Single
        If String.IsNullOrEmpty(values) Then
            Return 0.0F
        Else
            Dim value As Single = 0.0F
            Dim elements() As String = values.Split(",")
            If index < elements.Length Then
                value = Convert.ToSingle(elements(index))
            End If
            Return value
        End If

    End Function


#End Region
End Module
