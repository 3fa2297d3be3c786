' Converts pictures and videos listed in user-built rows into raw RGB565 data with ffmpeg and
' ffprobe, and holds Win32 and WMI helpers that read, write and size drives by byte offset in
' 512-byte sectors. BtAddFile_Click creates each row's controls and registers them in three
' dictionaries keyed by control kind plus row number, while parallel path arrays grow by one
' element per row. Double-clicking a row's input box fills those arrays, picks Picture or Video
' from the extension, derives the output name and asks ffprobe for the frame size.
' BtToHex_BW_Click runs BuildPictureCli and then ConvertFfmpeg for each picture row, then reads
' each resulting TEMP bitmap back and writes it out as text. These steps share class fields rather
' than parameters: the BtHexClicked and BtHexClickedBW flags, Cli, filetype, sectorsTowrite,
' totalDuration and _isConverting, so a Build*Cli call for a row must come before ConvertFfmpeg
' for that row.
Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Globalization
Imports System.Threading


Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Count of rows added so far, which is also the numeric suffix given to the next row's control
    ''' names; loops over rows run from 0 to DataRows - 1.
    ''' </summary>
    Dim DataRows As Integer = 0

    ''' <summary>
    ''' Row controls looked up by name plus row number, for example "TextBoxWidth3"; every key is
    ''' added once by BtAddFile_Click, and Dictionary.Add would throw on a repeated key.
    ''' </summary>
    Private TextBoxDictionary As New Dictionary(Of String, TextBox)
    Private ComboBoxDictionary As New Dictionary(Of String, ComboBox)
    Private CheckBoxDictionary As New Dictionary(Of String, CheckBox)
    ''' <summary>
    ''' Per-row directory of the chosen input file; an empty string marks a row whose input box was
    ''' cleared, and UBound of this array sets the row range in BtToHex_BW_Click.
    ''' </summary>
    Private FileAddress As String()
    Private FileNameNoExtension As String()
    Private FileNameIn As String()
    Private FileNameOut As String()
    Private FileDirectoryIn As String()
    Private FileDirectoryOut As String()
    ''' <summary>
    ''' Per-row output path under the TEMP folder, filled by BuildPictureCli only while one of the
    ''' hex flags is 1.
    ''' </summary>
    Private FileDirectoryOutHex As String()
    ''' <summary>
    ''' ffmpeg argument string built by BuildVideoCli or BuildPictureCli and consumed unchanged by
    ''' the next ConvertFfmpeg call.
    ''' </summary>
    Private Cli As String
    Private ffmpegpath As String
    ''' <summary>
    ''' Set for the duration of ConvertFfmpeg so that a second call returns at once and the row loop
    ''' in BtToHex_BW_Click can wait on it.
    ''' </summary>
    Private _isConverting As Boolean = False
    ''' <summary>
    ''' Source length in seconds from ffprobe; it is the divisor for the progress percentage in the
    ''' progress handlers.
    ''' </summary>
    Private totalDuration As Double
    Private framerate As Double
    ''' <summary>
    ''' Sectors per frame as set by the Build*Cli methods; ConvertFfmpeg multiplies it by duration
    ''' and frame rate for video rows.
    ''' </summary>
    Private sectorsTowrite As Long
    ''' <summary>
    ''' 1 for a picture, 2 for a video, set by BuildPictureCli or BuildVideoCli and read by
    ''' ConvertFfmpeg to choose how sectorsTowrite is scaled.
    ''' </summary>
    Private filetype As Byte
    Private sectorswritten As Long
    Private FileTable(4095) As Byte
    ''' <summary>
    ''' One sector's worth of bytes, matching BytesPerSector.
    ''' </summary>
    Private sectorData(511) As Byte
    Dim sectorbytes(3) As Byte
    Private filenumber As Integer
    Private dataavailable As Byte
    Private datawrittensofar As Long = 0
    Private callfromappend As Byte = 0
    Private bFileBmp As Byte
    Private i As Integer
    ''' <summary>
    ''' Set to 1 by the hex button handlers; while either flag is 1, BuildPictureCli and
    ''' ConvertFfmpeg work on FileDirectoryOutHex instead of FileDirectoryOut.
    ''' </summary>
    Private BtHexClicked As Integer
    Private BtHexClickedBW As Integer
    ''' <summary>
    ''' Number of text files written in the second pass of BtToHex_BW_Click; the TEMP folder is
    ''' opened only when it is above zero.
    ''' </summary>
    Private globalcounter As Integer
    ''' <summary>
    ''' Background colour fed to the ffmpeg color source in the non-hex picture commands, so
    ''' transparent parts of a picture come out in this colour.
    ''' </summary>
    Private GlobalColor As String = "#FFFFFF"
    ''' <summary>
    ''' Named mutex taken in Window_Loaded and kept for the life of the window so a second copy of
    ''' the program can detect the first.
    ''' </summary>
    Private objMutex As Mutex
    Private startbyte As Long
    Private startbyteoffset As Long
    Private startsector As Integer
    Private filestartSector As Long
    Private tempbytepointer As Long
    Private filealias As String
    Dim sbdefine As New StringBuilder
    Dim sbfunctions As New StringBuilder
    Private totalbyteswritten As Long

    ''' <summary>
    ''' Access rights and share modes passed to CreateFile; both read and write sharing are
    ''' requested so the drive can be opened while other handles to it exist.
    ''' </summary>
    Private Const GENERIC_READ As UInteger = &H80000000UI
    Private Const GENERIC_WRITE As UInteger = &H40000000UI
    Private Const FILE_SHARE_READ As UInteger = &H1
    Private Const FILE_SHARE_WRITE As UInteger = &H2

    ''' <summary>
    ''' OPEN_EXISTING opens only a device that already exists, and a handle equal to
    ''' INVALID_HANDLE_VALUE (-1) is how each CreateFile caller detects failure.
    ''' </summary>
    Private Const OPEN_EXISTING As UInteger = 3
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const FILE_BEGIN As UInteger = 0
    ''' <summary>
    ''' Declared as Integer with the high bit set because CreateFile's flags parameter is declared
    ''' As Integer here.
    ''' </summary>
    Private Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000I
    Private Const IOCTL_DISK_GET_LENGTH_INFO As UInteger = &H7405C
    ''' <summary>
    ''' Sector size used both for the 512-byte alignment rule on raw writes and as the divisor that
    ''' turns frame bytes into sectors.
    ''' </summary>
    Private Const BytesPerSector As Integer = 512
    Private Const FSCTL_LOCK_VOLUME As UInteger = &H90018
    Private Const IOCTL_DISK_BASE As UInteger = &H7UI
    Private Const METHOD_BUFFERED As UInteger = &H0UI
    Private Const FILE_ANY_ACCESS As UInteger = &H0UI
    Private Const IOCTL_DISK_GET_DRIVE_GEOMETRY As UInteger = &H70000
    Private Const FSCTL_DISMOUNT_VOLUME As UInteger = &H70020

    ''' <summary>
    ''' Single 64-bit field laid out sequentially so Marshal.PtrToStructure can read the length that
    ''' IOCTL_DISK_GET_LENGTH_INFO writes into unmanaged memory.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure GET_LENGTH_INFORMATION
        Public Length As Long
    End Structure


    ' Define the DISK_GEOMETRY structure
    <StructLayout(LayoutKind.Sequential)>
    Public Structure DISK_GEOMETRY
        ''' <summary>
        ''' Fields are declared in this order, with sequential layout, so the structure can be read
        ''' from a buffer written by DeviceIoControl.
        ''' </summary>
        Public Cylinders As Long
        Public MediaType As Integer
        Public TracksPerCylinder As Integer
        Public SectorsPerTrack As Integer
        Public BytesPerSector As Integer
    End Structure


    ''' <summary>
    ''' Opens the volume as "\\.\" plus the drive text, for example "E:" gives "\\.\E:", seeks to
    ''' startByte, reads bufferSize bytes and returns the buffer; any failed step prints the Win32
    ''' error number to the console and returns Nothing.
    ''' </summary>
    Public Function ReadRawDataFromDisk(driveLetter As String, startByte As Long, bufferSize As Integer) As Byte()
        Dim hFile As IntPtr
        Dim bytesRead As Integer
        ' VB array bounds are inclusive, so an upper bound of bufferSize - 1 gives exactly
        ' bufferSize elements.
        Dim buffer(bufferSize - 1) As Byte

        ' Open a handle to the physical drive
        hFile = CreateFile("\\.\" & driveLetter.TrimEnd(), GENERIC_WRITE Or GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_WRITE_THROUGH, IntPtr.Zero)
        If hFile = INVALID_HANDLE_VALUE Then
            Console.WriteLine($"Error opening drive: {Marshal.GetLastWin32Error()}")
            Return Nothing
        End If

        Try
            ' Set the file pointer to the start byte
            Dim lowPart As UInteger = CUInt(startByte And &HFFFFFFFFL)
            Dim highPart As Integer = CInt((startByte >> 32) And &HFFFFFFFFL)

            ' Adjust the file pointer to the start location
            Dim result As Integer = SetFilePointer(hFile, lowPart, highPart, FILE_BEGIN)
            If result = -1 Then
                Console.WriteLine($"Error setting file pointer: {Marshal.GetLastWin32Error()}")
                Return Nothing
            End If

            ' Read data from the raw disk
            If ReadFile(hFile, buffer, bufferSize, bytesRead, IntPtr.Zero) = False Then
                Console.WriteLine($"Error reading from drive: {Marshal.GetLastWin32Error()}")
                Return Nothing
            End If

            If FlushFileBuffers(hFile) = False Then
                Console.WriteLine($"Error flushing file buffers: {Marshal.GetLastWin32Error()}")
                Return Nothing
            End If
        Finally
            ' Close the handle to the drive
            CloseHandle(hFile)
        End Try


        Return buffer
    End Function

    ' Function to write raw data to the disk
    Public Function WriteRawDataToDisk(driveLetter As String, startByte As Long, data() As Byte, FileSizeOnSdCard As Integer) As Boolean
        ' Both the offset and the byte count must be whole sectors; startByte 1024 with size 1536
        ' passes, while startByte 1000 is refused before any handle is opened.
        If (startByte Mod BytesPerSector <> 0) OrElse (FileSizeOnSdCard Mod BytesPerSector <> 0) Then
            MsgBox("Raw writes must be 512-byte aligned.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            Return False
        End If

        Dim hFile As IntPtr
        Dim bytesWritten As Integer

        ' Open a handle to the physical drive
        hFile = CreateFile("\\.\" & driveLetter.TrimEnd(), GENERIC_WRITE Or GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_WRITE_THROUGH, IntPtr.Zero)
        If hFile = INVALID_HANDLE_VALUE Then
            Console.WriteLine($"Error opening drive: {Marshal.GetLastWin32Error()}")
            Return False
        End If

        Try
            ' Set the file pointer to the start byte
            Dim lowPart As UInteger = CUInt(startByte And &HFFFFFFFFL)
            Dim highPart As Integer = CInt((startByte >> 32) And &HFFFFFFFFL)

            ' Adjust the file pointer to the start location
            Dim result As Integer = SetFilePointer(hFile, lowPart, highPart, FILE_BEGIN)
            If result = -1 Then
                Console.WriteLine($"Error setting file pointer: {Marshal.GetLastWin32Error()}")
                ' The numeric suffixes on these messages tell the seek, write and flush failures
                ' apart.
                MsgBox("Failed to write data.5", MsgBoxStyle.OkOnly, "Error")
                Return False
            End If

            ' Write data to the disk
            If WriteFile(hFile, data, FileSizeOnSdCard, bytesWritten, IntPtr.Zero) = False Then
                Console.WriteLine($"Error writing to drive: {Marshal.GetLastWin32Error()}")
                MsgBox("Failed to write data.6", MsgBoxStyle.OkOnly, "Error")
                Return False
            End If

            ' Flush the file buffers to ensure data is physically written
            If FlushFileBuffers(hFile) = False Then
                Console.WriteLine($"Error flushing file buffers: {Marshal.GetLastWin32Error()}")
                MsgBox("Failed to write data.7", MsgBoxStyle.OkOnly, "Error")
                Return False
            End If
        Finally
            ' Close the handle to the drive
            CloseHandle(hFile)
        End Try

        Return True ' Indicate success
    End Function

    ''' <summary>
    ''' Same seek, write and flush sequence as WriteRawDataToDisk but on a whole disk by number, for
    ''' example 2 gives "\\.\PhysicalDrive2", so offset 0 is the disk's first sector rather than the
    ''' volume's.
    ''' </summary>
    Public Function WriteRawDataToPhysicalDrive(physicalDriveNumber As Integer,
                                            startByte As Long,
                                            data() As Byte, FileSizeOnSdCard As Integer) As Boolean
        If (startByte Mod BytesPerSector <> 0) OrElse (FileSizeOnSdCard Mod BytesPerSector <> 0) Then
            MsgBox("Raw writes must be 512-byte aligned.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            Return False
        End If

        Dim hFile As IntPtr
        Dim bytesWritten As Integer


        Dim PhysicalDrivePath As String = $"\\.\PhysicalDrive{physicalDriveNumber}"

        ' Open a handle to the physical drive
        hFile = CreateFile(PhysicalDrivePath, GENERIC_WRITE Or GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_WRITE_THROUGH, IntPtr.Zero)
        If hFile = INVALID_HANDLE_VALUE Then
            Console.WriteLine($"Error opening {PhysicalDrivePath}: {Marshal.GetLastWin32Error()}")
            Return False
        End If

        Try
            ' Set the file pointer
            Dim lowPart As UInteger = CUInt(startByte And &HFFFFFFFFL)
            Dim highPart As Integer = CInt((startByte >> 32) And &HFFFFFFFFL)

            ' Adjust the file pointer to the start location
            Dim result As Integer = SetFilePointer(hFile, lowPart, highPart, FILE_BEGIN)
            If result = -1 Then
                Console.WriteLine($"Error setting file pointer: {Marshal.GetLastWin32Error()}")
                MsgBox("Failed to set write position.", MsgBoxStyle.OkOnly, "Error")
                Return False
            End If

            ' Write data to the disk
            If WriteFile(hFile, data, FileSizeOnSdCard, bytesWritten, IntPtr.Zero) = False Then
                Console.WriteLine($"Error writing to {PhysicalDrivePath}: {Marshal.GetLastWin32Error()}")
                MsgBox("Failed to write data.", MsgBoxStyle.OkOnly, "Error")
                Return False
            End If

            ' Flush the file buffers to ensure data is physically written
            If FlushFileBuffers(hFile) = False Then
                Console.WriteLine($"Error flushing buffers: {Marshal.GetLastWin32Error()}")
                MsgBox("Failed to flush write buffers.", MsgBoxStyle.OkOnly, "Error")
                Return False
            End If
        Finally
            ' Close the handle to the drive
            CloseHandle(hFile)
        End Try

        Return True ' Indicate success
    End Function


    ''' <summary>
    ''' Walks WMI in two hops, from the logical disk to its partitions and from each partition to
    ''' its disk drive, fills the ByRef outputs from the first disk found and returns True; with no
    ''' association it returns False and leaves the outputs unchanged.
    ''' </summary>
    Private Function GetPhysicalDiskInfoFromDriveLetter(driveLetter As String,
                                                          ByRef physicalDriveNumber As Integer,
                                                          ByRef model As String,
                                                          ByRef sizeBytes As Long,
                                                          ByRef isRemovable As Boolean,
                                                          ByRef busType As String) As Boolean
        ' "E:\" becomes "E:", the form Win32_LogicalDisk uses for DeviceID.
        driveLetter = driveLetter.TrimEnd("\"c)

        ' Doubled braces in an interpolated string produce the literal braces WQL needs around the
        ' object path.
        Dim wmiQuery As String = $"ASSOCIATORS OF {{Win32_LogicalDisk.DeviceID='{driveLetter}'}} WHERE AssocClass=Win32_LogicalDiskToPartition"

        Using searcher As New ManagementObjectSearcher(wmiQuery)
            For Each logicalDisk As ManagementObject In searcher.Get()
                ' The objects returned by this query are partitions, so DeviceID here is a
                ' partition identifier used in the next query.
                Dim partitionId = logicalDisk("DeviceID")
                Dim diskQuery = $"ASSOCIATORS OF {{Win32_DiskPartition.DeviceID='{partitionId}'}} WHERE AssocClass=Win32_DiskDriveToDiskPartition"

                Using diskSearcher As New ManagementObjectSearcher(diskQuery)
                    For Each diskDrive As ManagementObject In diskSearcher.Get()
                        Dim deviceIdStr As String = diskDrive("DeviceID").ToString()
                        ' The DeviceID has the form "\\.\PHYSICALDRIVE1", which leaves "1";
                        ' Replace is case-sensitive and Int32.Parse throws if any other text
                        ' remains.
                        physicalDriveNumber = Int32.Parse(deviceIdStr.Replace("\\.\PHYSICALDRIVE", ""))
                        model = diskDrive("Model")?.ToString()
                        sizeBytes = CLng(diskDrive("Size"))
                        ' The null-conditional chain yields Nothing when MediaType is missing,
                        ' which becomes False; otherwise the test is a case-insensitive search for
                        ' "removable".
                        isRemovable = diskDrive("MediaType")?.ToString().ToLower().Contains("removable")
                        busType = diskDrive("InterfaceType")?.ToString()

                        Return True
                    Next
                End Using
            Next
        End Using

        Return False
    End Function


    ''' <summary>
    ''' Writes a three-line diskpart script (select the disk, clean, exit) to a temporary file, runs
    ''' diskpart on it elevated and hidden, waits for it to finish and deletes the script; clean
    ''' removes the partition information of the selected disk.
    ''' </summary>
    Private Sub DiskPartClean(physicalDriveNumber As Integer)
        Dim cmd As String = $"select disk {physicalDriveNumber}{vbCrLf}clean{vbCrLf}exit"
        Dim scriptPath As String = System.IO.Path.GetTempFileName()
        File.WriteAllText(scriptPath, cmd)

        Dim psi As New ProcessStartInfo("diskpart.exe")
        psi.Arguments = "/s """ & scriptPath & """"
        ' The runas verb only takes effect with UseShellExecute set to True, which is why that
        ' flag is set here, unlike the ffmpeg and ffprobe launches.
        psi.Verb = "runas" ' run as administrator
        psi.UseShellExecute = True
        psi.WindowStyle = ProcessWindowStyle.Hidden

        Dim p As Process = Process.Start(psi)
        ' Blocks the calling thread until diskpart ends, so the script file still exists while
        ' diskpart reads it and is deleted only afterwards.
        p.WaitForExit()

        File.Delete(scriptPath)
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        objMutex = New Mutex(False, "SdCardWriteRGB565")
        ' WaitOne with a zero timeout returns at once; False means another process holds the named
        ' mutex, so this copy releases its reference, shows a message and ends.
        If Not objMutex.WaitOne(0, False) Then
            objMutex.Close()
            objMutex = Nothing
            MessageBox.Show("ANOTHER INSTANCE IS ALREADY OPEN!")
            End
        End If

        InitializeComponent() ' Ensure UI components are initialized

        ' Fixing the thread culture to en-US makes Double.TryParse read ffprobe output such as
        ' "12.345000" with a dot as decimal separator on any system locale.
        Dim culture As New CultureInfo("en-US")
        Thread.CurrentThread.CurrentCulture = culture

        Dim drives() As DriveInfo = DriveInfo.GetDrives()

        For Each drive As DriveInfo In drives
            Dim Drvtyp As DriveType = drive.DriveType
        Next
    End Sub

    ''' <summary>
    ''' Re-enables the editable controls of every row from 0 to DataRows - 1 plus the two buttons;
    ''' the Ok check boxes are left as they are, and every row key must exist, which BtAddFile_Click
    ''' guarantees.
    ''' </summary>
    Public Sub EnableAll()
        For rowIndex As Integer = 0 To DataRows - 1
            Dim textBoxInputName = "TextBoxInput" + rowIndex.ToString()
            Dim textBoxOutputName = "TextBoxOutput" + rowIndex.ToString()
            Dim comboBoxTypeName = "ComboBoxType" + rowIndex.ToString()
            Dim textBoxWidthName = "TextBoxWidth" + rowIndex.ToString()
            Dim textBoxHeightName = "TextBoxHeight" + rowIndex.ToString()
            Dim checkBoxCropName = "CheckBoxCrop" + rowIndex.ToString()
            Dim textBoxAliasName = "TextBoxAlias" + rowIndex.ToString()

            TextBoxDictionary(textBoxInputName).IsEnabled = True
            TextBoxDictionary(textBoxOutputName).IsEnabled = True
            ComboBoxDictionary(comboBoxTypeName).IsEnabled = True
            TextBoxDictionary(textBoxWidthName).IsEnabled = True
            TextBoxDictionary(textBoxHeightName).IsEnabled = True
            CheckBoxDictionary(checkBoxCropName).IsEnabled = True
            TextBoxDictionary(textBoxAliasName).IsEnabled = True
        Next

        BtAddFile.IsEnabled = True
        BtToHex_BW.IsEnabled = True
    End Sub


    ''' <summary>
    ''' Pads the input on the right to 32 characters, so "abc" becomes "abc" followed by 29 spaces;
    ''' input longer than 32 is returned unchanged and spacingLeft stays 0.
    ''' </summary>
    Function AdjustStringRightMode1(input As String) As String
        Const targetLength As Integer = 32
        If input.Length > targetLength Then
            Return input
        End If

        Dim spacingLeft As Integer = 0
        Dim spacingRight = targetLength - spacingLeft - input.Length

        Return New String(" "c, spacingLeft) & input & New String(" "c, spacingRight)
    End Function

    ''' <summary>
    ''' Same padding as AdjustStringRightMode1 but to 64 characters.
    ''' </summary>
    Function AdjustStringRightMode2(input As String) As String
        Const targetLength As Integer = 64
        If input.Length > targetLength Then
            Return input
        End If

        Dim spacingLeft As Integer = 0
        Dim spacingRight = targetLength - spacingLeft - input.Length

        Return New String(" "c, spacingLeft) & input & New String(" "c, spacingRight)
    End Function

    ''' <summary>
    ''' Builds one horizontal row of eight controls, names each with the current DataRows value,
    ''' registers them in the dictionaries and attaches the input and combo handlers; the row panel
    ''' is appended to RowsPanel, so its index there equals the suffix used in the names.
    ''' </summary>
    Private Sub BtAddFile_Click(sender As Object, e As RoutedEventArgs) Handles BtAddFile.Click
        Dim rowStackPanel As New StackPanel With {.Orientation = Orientation.Horizontal}
        Dim textBoxInputName, textBoxOutputName, comboBoxTypeName, textBoxWidthName, textBoxHeightName, checkBoxCropName, textBoxAliasName, checkBoxOkName As String


        ' TextBoxInput
        Dim textBoxInput As New TextBox With {
            .Width = 131,
            .Height = 22,
            .Margin = New Thickness(2),
            .Foreground = New SolidColorBrush(SystemColors.ControlBrush.Color),
            .Background = Nothing
        }
        ' Names from 0 upward are unique because DataRows only ever grows, which keeps
        ' Dictionary.Add from throwing.
        textBoxInputName = "TextBoxInput" + DataRows.ToString()
        textBoxInput.Name = textBoxInputName
        TextBoxDictionary.Add(textBoxInputName, textBoxInput)
        AddHandler textBoxInput.MouseDoubleClick, AddressOf TextBoxInput_MouseDoubleClick
        AddHandler textBoxInput.TextChanged, AddressOf TextBoxInput_TextChanged ' attach textbox_textchanged to textbox so that it fires on every text change
        rowStackPanel.Children.Add(textBoxInput)

        ' TextBoxOutput
        Dim textBoxOutput As New TextBox With {
            .Width = 134,
            .Height = 22,
            .Margin = New Thickness(2),
            .Foreground = New SolidColorBrush(SystemColors.ControlBrush.Color),
            .Background = Nothing,
            .IsReadOnly = True
        }
        textBoxOutputName = "TextBoxOutput" + DataRows.ToString()
        textBoxOutput.Name = textBoxOutputName
        TextBoxDictionary.Add(textBoxOutputName, textBoxOutput)
        rowStackPanel.Children.Add(textBoxOutput)

        ' ComboBoxInput
        Dim comboBoxType As New ComboBox With {
            .Width = 76,
            .Height = 22,
            .Margin = New Thickness(2)
        }
        ' Item order matters: index 0 means Picture and index 1 means Video in every handler and
        ' conversion method.
        comboBoxType.Items.Add("Picture")
        comboBoxType.Items.Add("Video")
        ' Starts with no selection so the first real choice raises SelectionChanged.
        comboBoxType.SelectedIndex = -1
        comboBoxTypeName = "ComboBoxType" + DataRows.ToString()
        comboBoxType.Name = comboBoxTypeName
        ComboBoxDictionary.Add(comboBoxTypeName, comboBoxType)
        AddHandler comboBoxType.SelectionChanged, AddressOf ComboBox_SelectionChanged
        Dim style1 As Style = Resources("RoundedComboBoxStyle1")
        comboBoxType.Style = style1
        rowStackPanel.Children.Add(comboBoxType)

        ' TextBoxWidth
        Dim textBoxWidth As New TextBox With {
            .Width = 60,
            .Height = 22,
            .Margin = New Thickness(2),
            .Foreground = New SolidColorBrush(SystemColors.ControlBrush.Color),
            .Background = Nothing
        }
        textBoxWidthName = "TextBoxWidth" + DataRows.ToString()
        textBoxWidth.Name = textBoxWidthName
        TextBoxDictionary.Add(textBoxWidthName, textBoxWidth)
        rowStackPanel.Children.Add(textBoxWidth)

        ' TextBoxHeight
        Dim textBoxHeight As New TextBox With {
              .Width = 60,
              .Height = 22,
              .Margin = New Thickness(2),
              .Foreground = New SolidColorBrush(SystemColors.ControlBrush.Color),
              .Background = Nothing
        }
        textBoxHeightName = "TextBoxHeight" + DataRows.ToString()
        textBoxHeight.Name = textBoxHeightName
        TextBoxDictionary.Add(textBoxHeightName, textBoxHeight)
        rowStackPanel.Children.Add(textBoxHeight)

        ' CheckBoxCrop
        Dim checkBoxCrop As New CheckBox With {
            .Margin = New Thickness(12, 4, 0, 3)
        }
        ' The crop box is known only through its dictionary key; its Name property is not set.
        checkBoxCropName = "CheckBoxCrop" + DataRows.ToString()
        CheckBoxDictionary.Add(checkBoxCropName, checkBoxCrop)
        Dim style2 As Style = Resources("CheckBox1")
        checkBoxCrop.Style = style2
        rowStackPanel.Children.Add(checkBoxCrop)

        ' TextBoxAlias
        Dim textBoxAlias As New TextBox With {
            .Width = 210,
            .Height = 22,
            .Margin = New Thickness(2),
            .Foreground = New SolidColorBrush(SystemColors.ControlBrush.Color),
            .Background = Nothing
        }
        textBoxAliasName = "TextBoxAlias" + DataRows.ToString()
        textBoxAlias.Name = textBoxAliasName
        TextBoxDictionary.Add(textBoxAliasName, textBoxAlias)
        rowStackPanel.Children.Add(textBoxAlias)

        ' CheckBoxOk
        Dim checkBoxOk As New CheckBox With {
            .Margin = New Thickness(4, 6, 2, 2),
            .IsEnabled = False
        }
        checkBoxOkName = "CheckBoxOk" + DataRows.ToString()
        CheckBoxDictionary.Add(checkBoxOkName, checkBoxOk)
        Dim style3 As Style = Resources("CheckBox1")
        checkBoxOk.Style = style3
        rowStackPanel.Children.Add(checkBoxOk)

        RowsPanel.Children.Add(rowStackPanel)
        ' update array size:
        ReDim Preserve FileAddress(DataRows)
        ReDim Preserve FileNameNoExtension(DataRows)
        ReDim Preserve FileNameIn(DataRows)
        ReDim Preserve FileNameOut(DataRows)
        ReDim Preserve FileDirectoryIn(DataRows)
        ReDim Preserve FileDirectoryOut(DataRows)
        ReDim Preserve FileDirectoryOutHex(DataRows)

        ' Incremented last, after the names and array sizes above have used the old value.
        DataRows = DataRows + 1

    End Sub

    ''' <summary>
    ''' Lets the user choose a file, records its directory, names and full path for the row, selects
    ''' Picture or Video from the extension, derives the output name and fills width and height from
    ''' ffprobe.
    ''' </summary>
    Private Sub TextBoxInput_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim fileExtension As String
        Dim fileDialog As New OpenFileDialog With {
            .Title = "Select File",
            .InitialDirectory = Directory.GetCurrentDirectory()
        }
        Try
            If fileDialog.ShowDialog() = True Then
                ' seek stackpanel of textblock
                Dim textBoxInput As TextBox = CType(sender, TextBox)
                Dim rowPanel As StackPanel = FindParentStackPanel(textBoxInput)
                ' The row number comes from the panel's position in RowsPanel, which matches the
                ' name suffix because rows are only appended.
                Dim index As Integer = RowsPanel.Children.IndexOf(rowPanel)
                ' Get the names of other controls related to the row
                Dim textBoxOutputName As String = "TextBoxOutput" & index.ToString()
                Dim comboBoxTypeName As String = "ComboBoxType" & index.ToString()
                Dim checkBoxOkName As String = "CheckBoxOk" & index.ToString()
                Dim TextBoxWidthName As String = "TextBoxWidth" & index.ToString()
                Dim TextBoxHeightName As String = "TextBoxHeight" & index.ToString()

                ' Update relevant data in your dictionaries or arrays based on the index
                FileAddress(index) = Path.GetDirectoryName(fileDialog.FileName)
                FileNameNoExtension(index) = Path.GetFileNameWithoutExtension(fileDialog.FileName)
                FileNameIn(index) = Path.GetFileName(fileDialog.FileName)
                FileDirectoryIn(index) = Path.GetFullPath(fileDialog.FileName)
                ' Lowercased because IsPictureType and IsVideoType compare against lowercase
                ' extensions exactly.
                fileExtension = Path.GetExtension(fileDialog.FileName).ToLower()

                ' Automatically set the ComboBoxType based on file type
                ' Set the ComboBoxTypeX based on the detected type
                ' FileAddress is filled first so SelectionChanged sees the row as non-empty. That
                ' event fires only when the index changes, so the output names are also set again
                ' below for a file of the same type.
                If IsPictureType(fileExtension) Then
                    ComboBoxDictionary(comboBoxTypeName).SelectedIndex = 0  ' to trigger combobox_selectionchanged
                ElseIf IsVideoType(fileExtension) Then
                    ComboBoxDictionary(comboBoxTypeName).SelectedIndex = 1
                Else
                    ComboBoxDictionary(comboBoxTypeName).SelectedIndex = -1
                End If

                ' update in case file is not fresh empty

                If ComboBoxDictionary(comboBoxTypeName).SelectedIndex = 0 Then
                    ' A BMP input gets a "_NEW" suffix so its output cannot overwrite it:
                    ' C:\img\logo.bmp gives C:\img\logo_NEW.BMP, while logo.png gives
                    ' C:\img\logo.BMP.
                    If fileExtension = ".bmp" Then
                        FileDirectoryOut(index) = System.IO.Path.ChangeExtension(FileDirectoryIn(index), Nothing) + "_NEW.BMP"
                        FileNameOut(index) = FileNameNoExtension(index) + "_NEW.BMP"
                        ' One shared flag, not per row, holding whether the most recently named
                        ' picture input was a BMP.
                        bFileBmp = 1
                    Else
                        FileDirectoryOut(index) = System.IO.Path.ChangeExtension(FileDirectoryIn(index), "BMP")
                        FileNameOut(index) = FileNameNoExtension(index) & ".BMP"
                        bFileBmp = 0
                    End If
                ElseIf ComboBoxDictionary(comboBoxTypeName).SelectedIndex = 1 Then
                    ' Video rows get a .RGB output beside the input, for example clip.mp4 gives
                    ' clip.RGB.
                    FileDirectoryOut(index) = System.IO.Path.ChangeExtension(FileDirectoryIn(index), "RGB")
                    FileNameOut(index) = FileNameNoExtension(index) & ".RGB"
                End If

                ' Set the content of the text boxes accordingly
                textBoxInput.Text = FileNameIn(index)
                TextBoxDictionary(textBoxOutputName).Text = FileNameOut(index)
                ' A new input invalidates any earlier result for the row, so its Ok tick is
                ' cleared.
                CheckBoxDictionary(checkBoxOkName).IsChecked = False

                ' Get image height and width
                Dim imgdim As (width As Integer, height As Integer) = GetDimensions(FileDirectoryIn(index))
                Dim imgWidth As Integer = imgdim.width
                Dim imgHeight As Integer = imgdim.height

                TextBoxDictionary(TextBoxWidthName).Text = imgWidth.ToString()
                TextBoxDictionary(TextBoxHeightName).Text = imgHeight.ToString()
            End If
        Catch ex As Exception
            ' Any failure in this handler, including a missing ffprobe.exe when the process is
            ' started, ends up in one message box.
            MsgBox("FILE Error" + vbCrLf + ex.Message(), MsgBoxStyle.OkOnly, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the row's output path and name when its type changes, using the same naming rules
    ''' as the double-click handler.
    ''' </summary>
    Private Sub ComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim senderComboBox As ComboBox = CType(sender, ComboBox)
        Dim rowPanel As StackPanel = FindParentStackPanel(senderComboBox)
        Dim index As Integer = RowsPanel.Children.IndexOf(rowPanel)

        ' Get the names of other controls related to the row
        Dim TextBoxOutputName As String = "TextBoxOutput" & index.ToString()
        Dim ComboBoxTypeName As String = "ComboBoxType" & index.ToString()
        ' The arrays are created by the first ReDim Preserve in BtAddFile_Click, so this check
        ' skips the work if no row has been sized yet.
        If FileAddress IsNot Nothing Then
            ' VB string equality treats Nothing as equal to "", so a fresh row whose element was
            ' never filled also leaves here.
            If FileAddress(index) = "" Then
                Exit Sub
            End If
            If ComboBoxDictionary(ComboBoxTypeName).SelectedIndex = 0 Then
                If Path.GetExtension(FileDirectoryIn(index)).ToLower() = ".bmp" Then
                    FileDirectoryOut(index) = System.IO.Path.ChangeExtension(FileDirectoryIn(index), Nothing) + "_NEW.BMP"
                    FileNameOut(index) = FileNameNoExtension(index) + "_NEW.BMP"
                    TextBoxDictionary(TextBoxOutputName).Text = FileNameOut(index)
                    bFileBmp = 1
                Else
                    FileDirectoryOut(index) = System.IO.Path.ChangeExtension(FileDirectoryIn(index), "BMP")
                    FileNameOut(index) = FileNameNoExtension(index) & ".BMP"
                    TextBoxDictionary(TextBoxOutputName).Text = FileNameOut(index)
                    bFileBmp = 0
                End If
            ElseIf ComboBoxDictionary(ComboBoxTypeName).SelectedIndex = 1 Then
                FileDirectoryOut(index) = System.IO.Path.ChangeExtension(FileDirectoryIn(index), "RGB")
                FileNameOut(index) = FileNameNoExtension(index) & ".RGB"
                TextBoxDictionary(TextBoxOutputName).Text = FileNameOut(index)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing a row's input text marks the row empty by setting FileAddress to "" and clearing
    ''' its output box; the other path arrays keep their old values.
    ''' </summary>
    Private Sub TextBoxInput_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim textBoxInput As TextBox = CType(sender, TextBox)

        If String.IsNullOrEmpty(textBoxInput.Text) Then
            Dim rowPanel As StackPanel = FindParentStackPanel(textBoxInput)
            Dim index As Integer = RowsPanel.Children.IndexOf(rowPanel)

            Dim TextBoxOutputName As String = "TextBoxOutput" & index.ToString()
            FileAddress(index) = ""
            TextBoxDictionary(TextBoxOutputName).Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Climbs the visual tree from a row control to the nearest StackPanel, which for row controls
    ''' is the row panel; Nothing is returned if no StackPanel is found.
    ''' </summary>
    Private Function FindParentStackPanel(child As DependencyObject) As StackPanel
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(child)

        While parent IsNot Nothing AndAlso Not TypeOf parent Is StackPanel
            parent = VisualTreeHelper.GetParent(parent)
        End While

        Return TryCast(parent, StackPanel)
    End Function

    ''' <summary>
    ''' Reads the row's size, sets sectorsTowrite per frame and filetype 2, and builds an ffmpeg
    ''' command that writes raw big-endian RGB565 frames, vertically flipped and scaled, with audio
    ''' and subtitles dropped.
    ''' </summary>
    Public Sub BuildVideoCli(rowIndex As Integer)
        Dim TextBoxWidthName As String = "TextBoxWidth" & rowIndex.ToString()
        Dim TextBoxHeightName As String = "TextBoxHeight" & rowIndex.ToString()
        Dim CheckBoxCropName As String = "CheckBoxCrop" & rowIndex.ToString()
        Dim sWidth, sHeight As String
        sWidth = TextBoxDictionary(TextBoxWidthName).Text
        sHeight = TextBoxDictionary(TextBoxHeightName).Text
        ' Two bytes per pixel: 320x240 gives 153600 bytes, or 300 sectors; 100x100 gives 20000 /
        ' 512 = 39.0625, which VB rounds to 39 when storing into a Long, and non-numeric text
        ' makes Integer.Parse throw.
        sectorsTowrite = (Integer.Parse(sWidth) * Integer.Parse(sHeight) * 2) / BytesPerSector
        filetype = 2 ' video
        Cli = ""
        If CheckBoxDictionary(CheckBoxCropName).IsChecked Then
            ' The crop keeps the largest centred area with the target aspect: for a 1920x1080
            ' source and 320x240 target, 1920/1080 is at least 320/240, so the width becomes
            ' 1080*320/240 = 1440 with the full height kept, then the result is scaled.
            Cli = "-v error -i " + """" + FileDirectoryIn(rowIndex) + """" + " -vf ""crop='if(gte(iw/ih," + sWidth + "/" + sHeight + "),ih*" + sWidth + "/" + sHeight + ",iw):if(gte(iw/ih," + sWidth + "/" + sHeight + "),ih,iw*" + sHeight + "/" + sWidth + ")',vflip,scale=" + sWidth + ":" + sHeight + """" + " -pix_fmt rgb565be -f rawvideo -an -sn " + """" + FileDirectoryOut(rowIndex) + """" + " -progress pipe:1"
        Else
            Cli = "-v error -i " + """" + FileDirectoryIn(rowIndex) + """" + " -vf ""vflip,scale=" + sWidth + ":" + sHeight + """" + " -pix_fmt rgb565be -f rawvideo -an -sn " + """" + FileDirectoryOut(rowIndex) + """" + " -progress pipe:1"
        End If
    End Sub

    ''' <summary>
    ''' Reads the row's size, sets sectorsTowrite and filetype 1, and builds an ffmpeg command for a
    ''' single RGB565 little-endian image, choosing output path and filters from the BtHexClicked
    ''' and BtHexClickedBW flags.
    ''' </summary>
    Public Sub BuildPictureCli(rowIndex As Integer)
        Dim TextBoxWidthName As String = "TextBoxWidth" & rowIndex.ToString()
        Dim TextBoxHeightName As String = "TextBoxHeight" & rowIndex.ToString()
        Dim CheckBoxCropName As String = "CheckBoxCrop" & rowIndex.ToString()
        Dim sWidth, sHeight As String

        sWidth = TextBoxDictionary(TextBoxWidthName).Text
        sHeight = TextBoxDictionary(TextBoxHeightName).Text
        sectorsTowrite = (Integer.Parse(sWidth) * Integer.Parse(sHeight) * 2) / BytesPerSector
        filetype = 1 ' picture
        Cli = ""
        ' With either hex flag set, the output keeps its file name but moves to a TEMP folder
        ' beside the executable, for example C:\img\logo.BMP becomes <exe folder>\TEMP\logo.BMP;
        ' the folder is created when missing.
        If BtHexClicked = 1 Or BtHexClickedBW = 1 Then
            FileDirectoryOutHex(rowIndex) = FileDirectoryOut(rowIndex)

            Dim originalfile As String = Path.GetFileName(FileDirectoryOutHex(rowIndex))
            Dim tempDirectory As String = Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "TEMP")

            If Not System.IO.Directory.Exists(tempDirectory) Then
                System.IO.Directory.CreateDirectory(tempDirectory)
            End If

            FileDirectoryOutHex(rowIndex) = Path.Combine(tempDirectory, originalfile)

        End If
        ' Scales with nearest-neighbour and dithering off so each output pixel is a plain RGB565
        ' value; -y lets ffmpeg replace an existing file at the TEMP path.
        If BtHexClicked = 1 Then ' make temp image to disk with rgb565 format with ffmpeg, and read it back in to save it a hex 16 bit wide image to be used in embedded systems
            If CheckBoxDictionary(CheckBoxCropName).IsChecked Then
                Cli = "-y -v error -i " + """" + FileDirectoryIn(rowIndex) + """" + " -vf ""crop='if(gte(iw/ih," + sWidth + "/" + sHeight + "),ih*" + sWidth + "/" + sHeight + ",iw):if(gte(iw/ih," + sWidth + "/" + sHeight + "),ih,iw*" + sHeight + "/" + sWidth + ")',scale=" + sWidth + ":" + sHeight + ":flags=neighbor+accurate_rnd+full_chroma_int:sws_dither=none,format=rgb565le"" -pix_fmt rgb565le -sws_dither none" + " -f image2 " + """" + FileDirectoryOutHex(rowIndex) + """" + " -progress pipe:1"
            Else
                Cli = "-y -v error -i " + """" + FileDirectoryIn(rowIndex) + """" + " -vf ""scale=" + sWidth + ":" + sHeight + ":flags=neighbor+accurate_rnd+full_chroma_int:sws_dither=none,format=rgb565le"" -pix_fmt rgb565le -sws_dither none" + " -f image2 " + """" + FileDirectoryOutHex(rowIndex) + """" + " -progress pipe:1"
            End If
        ElseIf BtHexClickedBW = 1 Then ' make temp image to disk with rgb565 format with ffmpeg, and read it back in to save it a hex 16 bit wide image to be used in embedded systems
            ' Uses the same crop-and-scale arguments as the BtHexClicked branch above.
            If CheckBoxDictionary(CheckBoxCropName).IsChecked Then
                Cli = "-y -v error -i " + """" + FileDirectoryIn(rowIndex) + """" + " -vf ""crop='if(gte(iw/ih," + sWidth + "/" + sHeight + "),ih*" + sWidth + "/" + sHeight + ",iw):if(gte(iw/ih," + sWidth + "/" + sHeight + "),ih,iw*" + sHeight + "/" + sWidth + ")',scale=" + sWidth + ":" + sHeight + ":flags=neighbor+accurate_rnd+full_chroma_int:sws_dither=none,format=rgb565le"" -pix_fmt rgb565le -sws_dither none" + " -f image2 " + """" + FileDirectoryOutHex(rowIndex) + """" + " -progress pipe:1"
            Else
                Cli = "-y -v error -i " + """" + FileDirectoryIn(rowIndex) + """" + " -vf ""scale=" + sWidth + ":" + sHeight + ":flags=neighbor+accurate_rnd+full_chroma_int:sws_dither=none,format=rgb565le"" -pix_fmt rgb565le -sws_dither none" + " -f image2 " + """" + FileDirectoryOutHex(rowIndex) + """" + " -progress pipe:1"
            End If
        Else
            ' Input 0 is a solid GlobalColor frame at the target size and input 1 the picture; the
            ' picture is scaled with alpha kept and overlaid at 0:0, so its transparent areas show
            ' GlobalColor before conversion to RGB565.
            If CheckBoxDictionary(CheckBoxCropName).IsChecked Then
                Cli = "-y -v error -f lavfi -i color=" + GlobalColor + ":s=" + sWidth + "x" + sHeight + " -i " + """" + FileDirectoryIn(rowIndex) + """" + " -filter_complex ""[1:v]crop='if(gte(iw/ih," + sWidth + "/" + sHeight + "),ih*" + sWidth + "/" + sHeight + ",iw):if(gte(iw/ih," + sWidth + "/" + sHeight + "),ih,iw*" + sHeight + "/" + sWidth + ")',scale=" + sWidth + ":" + sHeight + ",format=rgba[fg];[0:v][fg]overlay=0:0"" -pix_fmt rgb565le -f image2 " + """" + FileDirectoryOut(rowIndex) + """" + " -progress pipe:1"
            Else
                Cli = "-y -v error -f lavfi -i color=" + GlobalColor + ":s=" + sWidth + "x" + sHeight + " -i " + """" + FileDirectoryIn(rowIndex) + """" + " -filter_complex ""[1:v]scale=" + sWidth + ":" + sHeight + ",format=rgba[fg];[0:v][fg]overlay=0:0"" -pix_fmt rgb565le -f image2 " + """" + FileDirectoryOut(rowIndex) + """" + " -progress pipe:1"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes an earlier output so that the file check after ffmpeg runs reflects only the current
    ''' conversion.
    ''' </summary>
    Private Sub EnsureOutputFile(rowIndex As Integer)
        If File.Exists(FileDirectoryOut(rowIndex)) Then
            File.Delete(FileDirectoryOut(rowIndex))
        End If
    End Sub

    ''' <summary>
    ''' Same as EnsureOutputFile for the TEMP path; BtToHex_BW_Click also calls it for non-picture
    ''' rows so no old bitmap is left for them.
    ''' </summary>
    Private Sub EnsureHexOutputFile(rowIndex As Integer)
        If File.Exists(FileDirectoryOutHex(rowIndex)) Then
            File.Delete(FileDirectoryOutHex(rowIndex))
        End If
    End Sub

    ''' <summary>
    ''' Parses "time=HH:MM:SS.cc" from each ffmpeg output line and maps it onto 0 to 10 of the bar,
    ''' e.g. 5 s of 20 s gives 2.5.
    ''' </summary>
    Private Sub UpdateProgressBar(sender As Object, e As DataReceivedEventArgs)
        If e.Data IsNot Nothing Then
            Dim output As String = e.Data

            ' Parse ffmpeg output to extract progress information
            Dim timeRegex As New Regex("time=(\d{2}:\d{2}:\d{2}\.\d{2})")
            Dim timeMatch As Match = timeRegex.Match(output)
            Dim currentTime As TimeSpan

            If timeMatch.Success AndAlso TimeSpan.TryParse(timeMatch.Groups(1).Value, currentTime) Then
                ' Calculate the progress percentage (assuming totalDuration is known)
                Dim progress As Double = currentTime.TotalSeconds / totalDuration * 10

                ' Update the progress bar value
                Dispatcher.Invoke(Sub()
                                      ProgressBar1.Value = Math.Min(progress, 10)
                                  End Sub)

                ' Allow UI to update
                DoEvents()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same parsing as UpdateProgressBar but scaled to the full 0 to 100, so 5 s of 20 s gives 25;
    ''' ConvertFfmpeg attaches it when Button is 1.
    ''' </summary>
    Private Sub UpdateProgressBar1(sender As Object, e As DataReceivedEventArgs)
        If e.Data IsNot Nothing Then
            Dim output As String = e.Data

            ' Parse ffmpeg output to extract progress information
            Dim timeRegex As New Regex("time=(\d{2}:\d{2}:\d{2}\.\d{2})")
            Dim timeMatch As Match = timeRegex.Match(output)
            Dim currentTime As TimeSpan

            If timeMatch.Success AndAlso TimeSpan.TryParse(timeMatch.Groups(1).Value, currentTime) Then
                ' Calculate the progress percentage (assuming totalDuration is known)
                Dim progress As Double = currentTime.TotalSeconds / totalDuration * 100

                ' Update the progress bar value
                Dispatcher.Invoke(Sub()
                                      ProgressBar1.Value = Math.Min(progress, 100)
                                  End Sub)

                ' Allow UI to update
                DoEvents()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Maps sector progress onto 10 to 100 of the bar, continuing after UpdateProgressBar's 0 to 10
    ''' range: 150 of 300 sectors gives 10 + 45 = 55.
    ''' </summary>
    Private Sub UpdateProgressBar2(sectorsWritten As Long, totalSectors As Long)
        ' Convert sectors to a percentage value
        Dim valueInpercent As Double = (sectorsWritten / totalSectors) * 90

        ' Update the progress bar value
        Dispatcher.Invoke(Sub()
                              ProgressBar1.Value = Math.Min(10 + valueInpercent, 100)
                          End Sub)

        ' Allow UI to update
        DoEvents()
    End Sub


    ''' <summary>
    ''' Asks ffprobe for the container duration as a bare number, reads the first line and returns
    ''' it in seconds, or 0 if the text does not parse, such as "N/A".
    ''' </summary>
    Private Function GetDuration(inputFile As String) As Double
        Dim durationInSeconds As Double = 0

        Using ffprobeProcess As New Process()
            ' ffprobe.exe is started by name only, whereas ConvertFfmpeg builds a full path for
            ' ffmpeg.exe from the current directory.
            ffprobeProcess.StartInfo.FileName = "ffprobe.exe"
            ffprobeProcess.StartInfo.Arguments = $"-v error -show_entries format=duration -of default=noprint_wrappers=1:nokey=1 ""{inputFile}"""
            ffprobeProcess.StartInfo.RedirectStandardOutput = True
            ffprobeProcess.StartInfo.UseShellExecute = False
            ffprobeProcess.StartInfo.CreateNoWindow = True
            ffprobeProcess.Start()

            Dim output As String = ffprobeProcess.StandardOutput.ReadLine()
            ffprobeProcess.WaitForExit()

            If Double.TryParse(output, durationInSeconds) Then
                Return durationInSeconds
            End If
        End Using

        ' Return 0 if there is an error parsing the duration
        Return 0
    End Function

    ''' <summary>
    ''' Reads the first video stream's frame rate as a fraction and divides it, so "30000/1001"
    ''' gives about 29.97 and "25/1" gives 25; any text that is not two numbers separated by "/"
    ''' returns 0.
    ''' </summary>
    Private Function GetFrameRate(inputFile As String) As Double
        Dim rate As Double = 0

        Using ffprobeProcess As New Process()
            ffprobeProcess.StartInfo.FileName = "ffprobe.exe"
            ffprobeProcess.StartInfo.Arguments = $"-v error -select_streams v:0 -show_entries stream=r_frame_rate -of default=noprint_wrappers=1:nokey=1 ""{inputFile}"""
            ffprobeProcess.StartInfo.RedirectStandardOutput = True
            ffprobeProcess.StartInfo.UseShellExecute = False
            ffprobeProcess.StartInfo.CreateNoWindow = True
            ffprobeProcess.Start()

            Dim output As String = ffprobeProcess.StandardOutput.ReadLine()
            ffprobeProcess.WaitForExit()

            Dim rateSplit As String() = output.Split("/"c)
            Dim numerator, denominator As Double

            If rateSplit.Length = 2 AndAlso Double.TryParse(rateSplit(0), numerator) AndAlso Double.TryParse(rateSplit(1), denominator) Then
                rate = numerator / denominator
            End If

            Return rate
        End Using
    End Function

    ''' <summary>
    ''' Pushes a nested dispatcher frame and queues ExitFrames at Background priority, so queued
    ''' input and rendering, which have higher priority, run before the frame ends and control
    ''' returns.
    ''' </summary>
    Private Sub DoEvents()
        Dim frame As New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf ExitFrames), frame)
        Dispatcher.PushFrame(frame)
    End Sub

    ''' <summary>
    ''' Ending the frame here is what lets Dispatcher.PushFrame in DoEvents return.
    ''' </summary>
    Private Function ExitFrames(frame As Object) As Object
        CType(frame, DispatcherFrame).Continue = False
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the volume read-only, asks IOCTL_DISK_GET_LENGTH_INFO for its length into unmanaged
    ''' memory sized to GET_LENGTH_INFORMATION, and returns the length in bytes; failure to open or
    ''' to query throws a Win32Exception carrying the Win32 error.
    ''' </summary>
    Public Shared Function GetDriveSizeUsingDeviceIoControl(driveLetter As String) As Long
        Dim hFile As IntPtr = CreateFile("\\.\" & driveLetter.TrimEnd("\"c), GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        If hFile = New IntPtr(INVALID_HANDLE_VALUE) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error())
        End If

        ' Starting at IntPtr.Zero lets the Finally call FreeHGlobal even when allocation never
        ' happened, because freeing a zero pointer does nothing.
        Dim buffer As IntPtr = IntPtr.Zero
        Try
            Dim dataSize As Integer = Marshal.SizeOf(GetType(GET_LENGTH_INFORMATION))
            buffer = Marshal.AllocHGlobal(dataSize)
            Dim bytesReturned As UInteger = 0

            If DeviceIoControl(hFile, IOCTL_DISK_GET_LENGTH_INFO, IntPtr.Zero, 0, buffer, CUInt(dataSize), bytesReturned, IntPtr.Zero) Then
                Dim diskLength As GET_LENGTH_INFORMATION = Marshal.PtrToStructure(Of GET_LENGTH_INFORMATION)(buffer)
                Return diskLength.Length
            Else
                Throw New Win32Exception(Marshal.GetLastWin32Error())
            End If
        Finally
            ' Runs on both the return and the throw path, so the buffer is freed and the handle
            ' closed once the handle was opened.
            Marshal.FreeHGlobal(buffer)
            CloseHandle(hFile)
        End Try
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match of a lowercase extension with its dot against the list; ".bmp"
    ''' here is what routes BMP inputs to the "_NEW" output name.
    ''' </summary>
    Private Function IsPictureType(ByVal extension As String) As Boolean
        Dim supportedPictureExtensions As String() = {".jpg", ".jpeg", ".png", ".gif", ".bmp", ".tiff", ".tif", ".webp", ".ico", ".psd", ".svg", ".heic", ".heif", ".jp2", ".j2k", ".jpf", ".jpx", ".j2c", ".xbm", ".pbm", ".pgm", ".ppm", ".pam", ".pfm", ".xbm"}
        Return supportedPictureExtensions.Contains(extension)
    End Function

    ''' <summary>
    ''' Same exact-match test as IsPictureType against the list of video extensions.
    ''' </summary>
    Private Function IsVideoType(ByVal extension As String) As Boolean
        Dim supportedVideoExtensions As String() = {".mp4", ".mov", ".wmv", ".flv", ".avi", ".mkv", ".webm", ".mpg", ".mpeg", ".3gp", ".m4v", ".asf", ".vob", ".ogv", ".mxf", ".ts", ".m2ts", ".mts", ".f4v", ".divx", ".xvid", ".m2v", ".svi", ".3g2", ".mpe", ".ogm", ".qt", ".m1v", ".mjpeg", ".mod", ".tod", ".trp", ".dv", ".yuv", ".rmvb", ".rm", ".nsv", ".amv", ".bik", ".vid"}
        Return supportedVideoExtensions.Contains(extension)
    End Function

    ''' <summary>
    ''' Runs ffprobe for the first video stream's width and height, which it prints on two lines,
    ''' and returns them as a tuple; fewer than two lines gives (0, 0), and a line that does not
    ''' parse leaves that value 0.
    ''' </summary>
    Private Function GetDimensions(ByVal inputFile As String) As (width As Integer, height As Integer)
        Dim frameWidth As Integer = 0
        Dim frameHeight As Integer = 0

        Using ffprobeProcess As New Process()
            ffprobeProcess.StartInfo.FileName = "ffprobe.exe"
            ffprobeProcess.StartInfo.Arguments = $"-v error -select_streams v:0 -show_entries stream=width,height -of default=noprint_wrappers=1:nokey=1 ""{inputFile}"""
            ffprobeProcess.StartInfo.RedirectStandardOutput = True
            ffprobeProcess.StartInfo.UseShellExecute = False
            ffprobeProcess.StartInfo.CreateNoWindow = True
            ffprobeProcess.Start()

            Dim output As String = ffprobeProcess.StandardOutput.ReadToEnd()
            ffprobeProcess.WaitForExit()

            ' Splits on the platform newline and drops empty entries, so a trailing line break
            ' does not count as a value.
            Dim lines() As String = output.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            If lines.Length >= 2 Then
                Integer.TryParse(lines(0), frameWidth)
                Integer.TryParse(lines(1), frameHeight)
            End If
        End Using

        Return (frameWidth, frameHeight)
    End Function

    ''' <summary>
    ''' Reads a 16-bit bitmap and writes each pixel as "0xHHHH", comma-separated, breaking the text
    ''' after every 36th pixel with a "_" line continuation, and returns width, height and the text
    ''' through the ByRef parameters.
    ''' </summary>
    Private Sub ReadRgb565Bmp(ByVal bmpPath As String, ByRef BmpWidth As Integer, ByRef BmpHeight As Integer, ByRef HexString As String)
        ' Read in BMP bytes
        Dim fileBytes() As Byte = File.ReadAllBytes(bmpPath)

        ' Extract width and height from header
        BmpWidth = BitConverter.ToInt32(fileBytes, 18)
        BmpHeight = BitConverter.ToInt32(fileBytes, 22)

        ' Find where image data starts
        Dim dataOffset As Integer = BitConverter.ToInt32(fileBytes, 10)

        Dim totalPixels As Integer = BmpWidth * BmpHeight
        Dim sb As New StringBuilder(totalPixels * 8)  ' Each pixel will produce at most 7 chars (0xFFFF,) plus account for occasional newlines
        Dim lineCounter As Integer = 0

        For pixelIndex As Integer = 0 To totalPixels - 1
            ' Pixels are read as one continuous run of 2-byte values starting at the data offset.
            Dim pixelOffset As Integer = dataOffset + (pixelIndex * 2)  ' 16-bit values are 2 bytes each
            If pixelOffset + 1 >= fileBytes.Length Then
                ' Protect from buffer overrun in case of malformed file
                Exit For
            End If

            Dim pixelValue As UInt16 = BitConverter.ToUInt16(fileBytes, pixelOffset)

            ' Append the hex representation of the pixel
            sb.Append("0x")
            ' X4 gives four uppercase hex digits with leading zeros, so 255 becomes "00FF".
            sb.Append(pixelValue.ToString("X4"))

            ' Append a comma if this is not the last pixel
            If pixelIndex < totalPixels - 1 Then
                sb.Append(",")
            End If

            ' Insert a newline every 36th pixel
            lineCounter += 1
            ' The counter resets only when the break is written, so 72 pixels produce one break
            ' after the 36th and none after the last.
            If lineCounter = 36 Then
                If pixelIndex < totalPixels - 1 Then
                    sb.AppendLine("_")
                    lineCounter = 0
                End If
            End If
        Next

        ' Assign the built string to the HexString output parameter
        HexString = sb.ToString()
    End Sub

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function ReadFile(hFile As IntPtr, lpBuffer() As Byte, nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The handle comes back as an Integer and is compared against -1 by the callers that open
    ''' drives.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CreateFile(lpFileName As String, dwDesiredAccess As UInteger, dwShareMode As UInteger, lpSecurityAttributes As IntPtr, dwCreationDisposition As UInteger, dwFlagsAndAttributes As Integer, hTemplateFile As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function DeviceIoControl(ByVal hDevice As IntPtr, ByVal dwIoControlCode As UInteger, ByVal lpInBuffer As IntPtr, ByVal nInBufferSize As UInteger, ByVal lpOutBuffer As IntPtr, ByVal nOutBufferSize As UInteger, ByRef lpBytesReturned As UInteger, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The high 32 bits of the offset are passed ByRef because the API reads them and writes back
    ''' the high part of the new position.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function SetFilePointer(hFile As IntPtr, lDistanceToMove As UInteger, ByRef lpDistanceToMoveHigh As Integer, dwMoveMethod As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function LockFile(hFile As IntPtr, dwFileOffsetLow As Integer, dwFileOffsetHigh As Integer, nNumberOfBytesToLockLow As Integer, nNumberOfBytesToLockHigh As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function UnlockFile(hFile As IntPtr, dwFileOffsetLow As Integer, dwFileOffsetHigh As Integer, nNumberOfBytesToUnlockLow As Integer, nNumberOfBytesToUnlockHigh As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Writes nNumberOfBytesToWrite bytes from the start of the managed array, and the count
    ''' actually written comes back through the ByRef parameter.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function WriteFile(hFile As IntPtr, lpBuffer() As Byte, nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function FlushFileBuffers(hFile As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Runs in two passes. First, ffmpeg converts every filled picture row into a 16bpp BMP under
    ''' the TEMP folder. Then each BMP is encoded and written as a .txt beside it. Setting
    ''' BtHexClickedBW here is what steers BuildPictureCli and ConvertFfmpeg to the TEMP path.
    ''' </summary>
    Private Async Sub BtToHex_BW_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BtToHex_BW.Click
        ' Only the BW flag is set, so BuildPictureCli takes its BW branch and both it and
        ' ConvertFfmpeg use the TEMP path for every row of this run.
        BtHexClicked = 0
        BtHexClickedBW = 1

        If FileAddress IsNot Nothing Then
            ' UBound of FileAddress is DataRows - 1, so the loops cover every added row.
            Dim imax As Integer = UBound(FileAddress)
            Dim i As Integer
            Dim pictureWidth As Integer
            Dim pictureHeight As Integer
            Dim textBoxInputName As String
            Dim textBoxOutputName As String
            Dim comboBoxTypeName As String
            Dim textBoxWidthName As String
            Dim textBoxHeightName As String
            Dim checkBoxCropName As String
            Dim textBoxAliasName As String
            Dim checkBoxOkName As String
            ' All Ok ticks are cleared first so only rows finished by this run end up ticked.
            For i = 0 To imax
                checkBoxOkName = "CheckBoxOk" + i.ToString()
                CheckBoxDictionary(checkBoxOkName).IsChecked = False
            Next

            For i = 0 To UBound(FileAddress)
                ' Pumps the UI while a conversion is running; since each ConvertFfmpeg below is
                ' awaited, the flag is normally already clear when a row starts.
                Do While _isConverting = True
                    DoEvents()
                Loop
                ' Get the names of other controls related to the row
                textBoxInputName = "TextBoxInput" & i.ToString()
                textBoxOutputName = "TextBoxOutput" & i.ToString()
                comboBoxTypeName = "ComboBoxType" & i.ToString()
                textBoxWidthName = "TextBoxWidth" & i.ToString()
                textBoxHeightName = "TextBoxHeight" & i.ToString()
                checkBoxCropName = "CheckBoxCrop" & i.ToString()
                textBoxAliasName = "TextBoxAlias" & i.ToString()
                checkBoxOkName = "CheckBoxOk" & i.ToString()

                ' exit if empty
                If TextBoxDictionary(textBoxInputName).Text = "" And TextBoxDictionary(textBoxOutputName).Text = "" And TextBoxDictionary(textBoxWidthName).Text = "" And TextBoxDictionary(textBoxHeightName).Text = "" And TextBoxDictionary(textBoxWidthName).Text = "" And TextBoxDictionary(textBoxAliasName).Text = "" Then
                    Continue For
                ElseIf TextBoxDictionary(textBoxInputName).Text = "" Then
                    MsgBox("Select input file Or delete row!", MsgBoxStyle.OkOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(textBoxOutputName).Text = "" Then
                    MsgBox("Select output file Or delete row!", MsgBoxStyle.OkOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(textBoxWidthName).Text = "" Then
                    MsgBox("Select width Or delete row!", MsgBoxStyle.OkOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(textBoxHeightName).Text = "" Then
                    MsgBox("Select height Or delete row!", MsgBoxStyle.OkOnly, "Error")
                    Exit Sub
                End If

                ' Disable controls of the row being converted
                TextBoxDictionary(textBoxInputName).IsEnabled = False
                TextBoxDictionary(textBoxOutputName).IsEnabled = False
                ComboBoxDictionary(comboBoxTypeName).IsEnabled = False
                TextBoxDictionary(textBoxWidthName).IsEnabled = False
                TextBoxDictionary(textBoxHeightName).IsEnabled = False
                CheckBoxDictionary(checkBoxCropName).IsEnabled = False
                TextBoxDictionary(textBoxAliasName).IsEnabled = False
                BtAddFile.IsEnabled = False
                BtToHex_BW.IsEnabled = False

                ' Perform the conversion for the row
                Try
                    If ComboBoxDictionary(comboBoxTypeName).SelectedIndex = 0 Then
                        BuildPictureCli(i)
                        ' Button 1 selects the 0 to 100 progress handler and the re-enabling step
                        ' inside ConvertFfmpeg; the await resumes this loop only after ffmpeg has
                        ' exited.
                        Await ConvertFfmpeg(i, 1)
                    Else
                        ' Only picture rows are converted. An old BMP of the row is deleted, so the
                        ' second pass reports the row instead of encoding a stale picture.
                        EnsureHexOutputFile(i)
                        ' EnableAll re-enables every row and both buttons, not only the row
                        ' skipped here.
                        EnableAll()
                    End If
                Catch ex As Exception
                    ' Width or height that is not a number, or a missing ffmpeg or ffprobe, stops
                    ' the run with a message.
                    MsgBox("Conversion Error" + vbCrLf + ex.Message(), MsgBoxStyle.OkOnly, "Error")
                    ' Re-enables everything before leaving so no row is left disabled after the
                    ' error.
                    EnableAll()
                    Exit Sub
                End Try

            Next

            ' Second pass: every non-empty row must now also have an alias, because it becomes the
            ' variable name in the written text.
            globalcounter = 0
            Dim imax1 As Integer = UBound(FileAddress)

            For i = 0 To imax1
                ' Filled with the encoded picture by the read call below and then wrapped in the
                ' header.
                Dim TempBufferPrepareBw = ""
                ' Get the names of other controls related to the row
                textBoxInputName = "TextBoxInput" & i.ToString()
                textBoxOutputName = "TextBoxOutput" & i.ToString()
                comboBoxTypeName = "ComboBoxType" & i.ToString()
                textBoxWidthName = "TextBoxWidth" & i.ToString()
                textBoxHeightName = "TextBoxHeight" & i.ToString()
                checkBoxCropName = "CheckBoxCrop" & i.ToString()
                textBoxAliasName = "TextBoxAlias" & i.ToString()
                checkBoxOkName = "CheckBoxOk" & i.ToString()

                ' exit if empty
                If TextBoxDictionary(textBoxInputName).Text = "" And TextBoxDictionary(textBoxOutputName).Text = "" And TextBoxDictionary(textBoxWidthName).Text = "" And TextBoxDictionary(textBoxHeightName).Text = "" And TextBoxDictionary(textBoxWidthName).Text = "" And TextBoxDictionary(textBoxAliasName).Text = "" Then
                    Continue For
                ElseIf TextBoxDictionary(textBoxInputName).Text = "" Then
                    MsgBox("Select input file Or delete row!", MsgBoxStyle.OkOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(textBoxOutputName).Text = "" Then
                    MsgBox("Select output file Or delete row!", MsgBoxStyle.OkOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(textBoxWidthName).Text = "" Then
                    MsgBox("Select width Or delete row!", MsgBoxStyle.OkOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(textBoxHeightName).Text = "" Then
                    MsgBox("Select height Or delete row!", MsgBoxStyle.OkOnly, "Error")
                    Exit Sub
                ElseIf TextBoxDictionary(textBoxAliasName).Text = "" Then
                    MsgBox("Select alias Or delete row!", MsgBoxStyle.OkOnly, "Error")
                    Exit Sub
                End If

                ' Disable controls of the row being converted
                TextBoxDictionary(textBoxInputName).IsEnabled = False
                TextBoxDictionary(textBoxOutputName).IsEnabled = False
                ComboBoxDictionary(comboBoxTypeName).IsEnabled = False
                TextBoxDictionary(textBoxWidthName).IsEnabled = False
                TextBoxDictionary(textBoxHeightName).IsEnabled = False
                CheckBoxDictionary(checkBoxCropName).IsEnabled = False
                TextBoxDictionary(textBoxAliasName).IsEnabled = False
                BtAddFile.IsEnabled = False
                BtToHex_BW.IsEnabled = False

                ' Reads the BMP that the first pass wrote to FileDirectoryOutHex(i). A row with no
                ' readable BMP is reported, left unticked, and the next row follows.
                Try
                    ' Receives the picture's width and height along with the encoded data used in
                    ' the header.
                    ReadRgb565BmpRleEpd(FileDirectoryOutHex(i), pictureWidth, pictureHeight, TempBufferPrepareBw)
                Catch ex As Exception
                    MsgBox("FILE Error" + vbCrLf + ex.Message(), MsgBoxStyle.OkOnly, "Error")
                    CheckBoxDictionary(checkBoxOkName).IsChecked = False
                    EnableAll()
                    Continue For
                End Try

                ' Prepare header for each file changing alias (not filename, only alias inside array of bytes)
                TempBufferPrepareBw = "' " & pictureWidth.ToString() & "x" & pictureHeight.ToString() & vbCrLf + "Dim " + TextBoxDictionary(textBoxAliasName).Text + " As Flash8 = " + TempBufferPrepareBw + ""

                ' Saved beside the TEMP bitmap with a .txt extension, for example TEMP\logo.BMP
                ' gives TEMP\logo.txt, in ASCII.
                File.WriteAllText(Path.ChangeExtension(FileDirectoryOutHex(i), ".txt"), TempBufferPrepareBw, System.Text.Encoding.ASCII)

                ' Increment global variable
                globalcounter += 1

                ' Enable controls of the row after conversion
                TextBoxDictionary(textBoxInputName).IsEnabled = True
                TextBoxDictionary(textBoxOutputName).IsEnabled = True
                ComboBoxDictionary(comboBoxTypeName).IsEnabled = True
                TextBoxDictionary(textBoxWidthName).IsEnabled = True
                TextBoxDictionary(textBoxHeightName).IsEnabled = True
                CheckBoxDictionary(checkBoxCropName).IsEnabled = True
                TextBoxDictionary(textBoxAliasName).IsEnabled = True
                BtAddFile.IsEnabled = True
                BtToHex_BW.IsEnabled = True

                ' Set CheckBoxOkX.IsChecked to True
                CheckBoxDictionary(checkBoxOkName).IsChecked = True

            Next

            If globalcounter > 0 Then
                Dim tempstr As String
                tempstr = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
                tempstr += "\TEMP"
                ' The folder path is built the same way as in BuildPictureCli, so Explorer opens
                ' where the bitmaps and text files were written.
                Process.Start("explorer.exe", tempstr)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Runs ffmpeg with the Cli prepared by a Build*Cli call for the same row, reports progress
    ''' from its output, checks the result and, for Button 1, re-enables the row and ticks its Ok
    ''' box; the Finally clears _isConverting on every exit path.
    ''' </summary>
    Private Async Function ConvertFfmpeg(rowIndex As Integer, Button As Byte) As Task
        ' A call made while another conversion runs shows a message and returns a completed task
        ' without converting anything.
        If _isConverting Then
            MessageBox.Show("Conversion is already in progress.")
            Exit Function
        End If

        _isConverting = True

        Try
            Dim textBoxInputName = "TextBoxInput" + rowIndex.ToString()
            Dim textBoxOutputName = "TextBoxOutput" + rowIndex.ToString()
            Dim comboBoxTypeName = "ComboBoxType" + rowIndex.ToString()
            Dim textBoxWidthName = "TextBoxWidth" + rowIndex.ToString()
            Dim textBoxHeightName = "TextBoxHeight" + rowIndex.ToString()
            Dim checkBoxCropName = "CheckBoxCrop" + rowIndex.ToString()
            Dim textBoxAliasName = "TextBoxAlias" + rowIndex.ToString()
            Dim checkBoxOkName = "CheckBoxOk" + rowIndex.ToString()

            ' Which earlier output gets deleted follows the same flags that BuildPictureCli used
            ' to pick the output path.
            If BtHexClicked = 0 And BtHexClickedBW = 0 Then
                EnsureOutputFile(rowIndex)
            ElseIf BtHexClicked = 1 Or BtHexClickedBW = 1 Then
                EnsureHexOutputFile(rowIndex)
            End If

            ' Duration feeds the progress percentage; the frame rate is fetched only for Video
            ' rows, where it scales sectorsTowrite.
            totalDuration = GetDuration(FileDirectoryIn(rowIndex))
            If ComboBoxDictionary(comboBoxTypeName).SelectedIndex = 1 Then
                framerate = GetFrameRate(FileDirectoryIn(rowIndex))
            End If

            ' ffmpeg.exe is expected in the process's current directory.
            ffmpegpath = Path.Combine(Directory.GetCurrentDirectory(), "ffmpeg.exe")

            If filetype = 1 Then  ' picture
                sectorsTowrite = sectorsTowrite
            ElseIf filetype = 2 Then   ' video
                ' Per-frame sectors times seconds times frames per second: 300 sectors per frame
                ' for 10 s at 25 fps gives 75000 sectors.
                sectorsTowrite = CLng(sectorsTowrite * totalDuration * framerate)
            End If

            ' Set before the first await, so it runs on the UI thread.
            ProgressBar1.Value = 0 ' Reset the progress bar

            Using ffmpegProcess As New Process()
                ffmpegProcess.StartInfo.FileName = ffmpegpath
                ffmpegProcess.StartInfo.Arguments = Cli
                ffmpegProcess.StartInfo.RedirectStandardOutput = True
                ffmpegProcess.StartInfo.RedirectStandardError = True
                ffmpegProcess.StartInfo.UseShellExecute = False
                ffmpegProcess.StartInfo.CreateNoWindow = True

                ' Add event handlers for OutputDataReceived and ErrorDataReceived events
                If Button = 1 Then
                    AddHandler ffmpegProcess.OutputDataReceived, AddressOf UpdateProgressBar1
                    AddHandler ffmpegProcess.ErrorDataReceived, AddressOf UpdateProgressBar1
                Else
                    AddHandler ffmpegProcess.OutputDataReceived, AddressOf UpdateProgressBar
                    AddHandler ffmpegProcess.ErrorDataReceived, AddressOf UpdateProgressBar
                End If

                ffmpegProcess.Start()
                ' Asynchronous line reading must start on both streams for the DataReceived
                ' handlers to fire, and reading both keeps either pipe from filling up while
                ' ffmpeg runs.
                ffmpegProcess.BeginOutputReadLine()
                ffmpegProcess.BeginErrorReadLine()

                ' Wait for the process to exit
                Await Task.Run(Sub() ffmpegProcess.WaitForExit())

                ' Clean up resources
                ffmpegProcess.CancelOutputRead()
                ffmpegProcess.CancelErrorRead()

                ' Check if the file has been created and its size is greater than zero
                Dim outputFile As String = If(BtHexClicked = 1 Or BtHexClickedBW = 1, FileDirectoryOutHex(rowIndex), FileDirectoryOut(rowIndex))

                ' The message appears only when ffmpeg exited with a non-zero code and the output
                ' file is missing or empty; either a zero exit code or a non-empty file counts as
                ' success.
                If Not (ffmpegProcess.ExitCode = 0 OrElse (File.Exists(outputFile) AndAlso New FileInfo(outputFile).Length > 0)) Then
                    MessageBox.Show("Conversion failed.")
                End If

                ffmpegProcess.Dispose()

                ' Enable controls of the row after conversion
                If Button = 1 Then
                    TextBoxDictionary(textBoxInputName).IsEnabled = True
                    TextBoxDictionary(textBoxOutputName).IsEnabled = True
                    ComboBoxDictionary(comboBoxTypeName).IsEnabled = True
                    TextBoxDictionary(textBoxWidthName).IsEnabled = True
                    TextBoxDictionary(textBoxHeightName).IsEnabled = True
                    CheckBoxDictionary(checkBoxCropName).IsEnabled = True
                    TextBoxDictionary(textBoxAliasName).IsEnabled = True
                    BtAddFile.IsEnabled = True
                    BtToHex_BW.IsEnabled = True

                    CheckBoxDictionary(checkBoxOkName).IsChecked = True
                End If
            End Using
        Finally
            ' Cleared here so a thrown exception does not leave later conversions refused and the
            ' wait loop in BtToHex_BW_Click spinning.
            _isConverting = False
        End Try

    End Function

End Class
