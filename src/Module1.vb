Imports System.IO
Imports System.Management

Module Module1

    Sub Main()
        On Error Resume Next

        Dim UserDesktop As String = My.Computer.FileSystem.SpecialDirectories.Desktop

        ' delete the toolbar install folder
        If Directory.Exists("C:\Program Files\Fennotra\Fennotra Toolbar 3.3") Then
            Directory.Delete("C:\Program Files\Fennotra\Fennotra Toolbar 3.3", True)
        End If

        If Directory.Exists("C:\Program Files (x86)\Fennotra\Fennotra Toolbar 3.3") Then
            Directory.Delete("C:\Program Files (x86)\Fennotra\Fennotra Toolbar 3.3", True)
        End If

        ' delete all instances of the old shortcut

        ' delete the shortcut if it exists on the desktop
        If File.Exists(UserDesktop & "\Fennotra Toolbar 3.3.lnk") Then
            File.Delete(UserDesktop & "\Fennotra Toolbar 3.3.lnk")
        End If

        If File.Exists(UserDesktop & "\Fennotra Toolbar 3.3 wd.lnk") Then
            File.Delete(UserDesktop & "\Fennotra Toolbar 3.3 wd.lnk")
        End If

        ' delete registration apps
        If (File.Exists(UserDesktop + "\Registrations 2.1.exe")) Then
            File.Delete(UserDesktop + "\Registrations 2.1.exe")
        End If

        ' delete the programs folder on the desktop
        If (Directory.Exists(UserDesktop + "\Fennotra\Fennotra Programs d")) Then Directory.Delete(UserDesktop + "\Fennotra\Fennotra Programs d", True)

        ' download newest version
        ' delete previous download
        If File.Exists(UserDesktop & "\Fennotra Toolbar.exe") Then
            File.Delete(UserDesktop & "\Fennotra Toolbar.exe")
        End If

        My.Computer.Network.DownloadFile("https://www.toolbar-downloads.example/Fennotra Toolbar.exe", UserDesktop & "\Fennotra Toolbar.exe")

        ' if valid dongle exists then copy executable to the dongle
        If (DongleSeemsThere()) Then

            ' delete old version with date
            If Directory.Exists(driveHarf & ":\Fennotra Programs wd\Fennotra Toolbar 3.3") Then Directory.Delete(driveHarf & ":\Fennotra Programs wd\Fennotra Toolbar 3.3", True)

            ' delete registration file
            If (File.Exists(driveHarf + ":\Fennotra Programs wd\Registrations 2.1.exe")) Then
                File.Delete(driveHarf + ":\Fennotra Programs wd\Registrations 2.1.exe")
            End If

            ' copy toolbar executable over (if file exists, otherwise skip)
            If File.Exists(UserDesktop + "\Fennotra Toolbar.exe") Then
                File.Copy(UserDesktop + "\Fennotra Toolbar.exe", driveHarf + ":\Fennotra Programs wd\Fennotra Toolbar.exe", True)
            End If
        End If
    End Sub


    Public Function getDriveHarf() As String

        Dim drive As IO.DriveInfo
        Dim drive_letter As String = String.Empty

        For Each drive In My.Computer.FileSystem.Drives
            If drive.DriveType = IO.DriveType.Removable Then
                drive_letter = Microsoft.VisualBasic.Left(drive.Name, 1)

                If File.Exists(drive_letter & ":\Fennotra Dongle\Do NOT Open.txt") Then
                    getDriveHarf = drive_letter
                    Exit For
                End If

            End If
        Next
    End Function

    Dim driveHarf As String = getDriveHarf()


    Dim NumDongle As String = String.Empty
    Dim CodeClient As String = String.Empty

    Public Function DongleSeemsThere() As Boolean

        On Error Resume Next

        Dim dnge As String
        Dim Drive As System.IO.DriveInfo
        Dim LaClé As String
        Dim Contenu As String
        Dim LeCode As String

        dnge = String.Empty
        LeCode = String.Empty
        LaClé = String.Empty
        Contenu = String.Empty
        DongleSeemsThere = False

        For Each drive In My.Computer.FileSystem.Drives
            If drive.DriveType = IO.DriveType.Removable Then

                dnge = GetSerialNumber((drive.Name.TrimEnd("\")))

                If Not String.IsNullOrEmpty(dnge) Then
                    LaClé = Microsoft.VisualBasic.Left(drive.Name.ToString, 1)

                    If File.Exists(LaClé & ":\Fennotra Dongle\Do NOT Open.txt") Then
                        FileOpen(1, LaClé & ":\Fennotra Dongle\Do NOT Open.txt", OpenMode.Input)
                        Contenu = LineInput(1)

                        If Contenu.Length = 94 Then
                            LeCode = String.Concat( _
                                 Contenu.Substring(22, 1), _
                                 Contenu.Substring(35, 1), _
                                 Contenu.Substring(68, 1), _
                                 Contenu.Substring(93, 1), _
                                 Contenu.Substring(41, 1), _
                                 Contenu.Substring(23, 1))
                        End If

                        FileClose(1)

                        If Not String.IsNullOrEmpty(LeCode) Then
                            If LeCode.Length = 6 Then
                                DongleSeemsThere = True
                                NumDongle = dnge
                                CodeClient = LeCode
                                driveHarf = LaClé
                                Exit For
                            End If
                        End If
                    End If
                End If
            End If
        Next


    End Function

    Public Function GetSerialNumber(ByVal DriveLetter As String) As String
        Try

            Dim strHD As String = ""
            Dim strDeviceStuff() As String
            Dim strString As String
            Dim moPartitions As Management.ManagementObject
            Dim moDrives As Management.ManagementObject
            Dim moLogicalDisks As Management.ManagementObject
            Dim moDrivesClass As Management.ManagementClass
            Dim DrivesClass As Management.ManagementObject

            'The DriveLetter looks something like this: 'C:\' but the Win32_LogicalDisk class only accepts
            'the DeviceID property to look like C: so we need to trim the "\" from the DriveLetter if it is passed
            'with it

            moLogicalDisks = New ManagementObject("Win32_LogicalDisk.DeviceID='" & DriveLetter.TrimEnd("\") & "'")

            'Gets the 'Win32_DiskPartition' related to the Win32_LogicalDisk
            For Each moPartitions In moLogicalDisks.GetRelated("Win32_DiskPartition")
                'Gets the 'Win32_DiskDrive' related to the "Win32_DiskPartition" which is related to the "Win32_LogicalDisk"
                For Each moDrives In moPartitions.GetRelated("Win32_DiskDrive")

                    'Finally gets the Win32_Diskdrive where the Serial Number is
                    'This Win32_Diskdrive is the same as the others we used before, it is just reached in a different way
                    'Create a class from the 'Win32_Diskdrive' so that we can access it
                    moDrivesClass = New ManagementClass("Win32_DiskDrive")

                    'Loop through each diskdrive on the usb. In my case there is only one
                    For Each DrivesClass In moDrivesClass.GetInstances
                        'match the DeviceIDs
                        If DrivesClass("DeviceID").ToString = moDrives("DeviceID").ToString Then
                            'Get the PNPDeviceID of the current Win32_Diskdrive
                            strString = DrivesClass("PnPDeviceID").ToString
                            'If it is a USB drive we can trust the PNPDeviceID
                            If strString.StartsWith("USBSTOR") Then
                                'split the PNPDeviceID by '\' and '&'
                                strDeviceStuff = strString.Split("\&".ToCharArray)
                                'The devicestuff array will look like this if we have a Memcorder Pro:
                                '{"USBSTOR","STOR","00","DFPC-FROGPWsZICvs","0x0"}
                                'Element 1 is the Drive Type
                                'Element 2 is USB-Spec(?) or drive type
                                'Element 3 is Firmware version or similar drive description
                                'Element 4 is finally the serial number.
                                'The second last value is the serialnumber
                                strHD = strDeviceStuff(strDeviceStuff.Length - 2)
                            End If

                        End If
                    Next
                Next
            Next
            GetSerialNumber = strHD

        Catch ex As Exception
            MsgBox("errgetsernum")
        End Try

    End Function

End Module
