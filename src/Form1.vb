' Validates a firmware file and writes it to a USB device through DFU-class control transfers,
' using LibUsbDotNet on a Windows Forms form. A polling timer opens the device and enables the
' upgrade button only while the device is open and an accepted file path is stored in strFilename.
' The FileOk handler sets or clears that path. The upgrade click reads the element address and
' length from the file header and brings the device to dfuIDLE. It then erases two 1024-byte pages
' per command and sends the data in 1010-byte packets, each preceded by an address command and
' followed by status polls. All steps share MyUsbDevice, one buffer and currentState, which
' GetState and GetStatus overwrite on every call.
Imports LibUsbDotNet                                                            ' Includes the basic UsbDotNet Class Library
Imports LibUsbDotNet.Info
Imports LibUsbDotNet.Main
Imports System.IO                                                           ' for the file system dialog and other output

''' <summary>
''' All handlers run on the UI thread, so the upgrade loops call DoEvents to keep the form painting,
''' and the timer is stopped while they run.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' State codes match the bState byte that GetState and GetStatus store in currentState; each
    ''' value is also the index of its text in stateArray, e.g. STATE_dfuDNBUSY = 4 maps to "DFU
    ''' Dnload Busy".
    ''' </summary>
    Public Const STATE_appIDLE As Integer = 0
    Public Const STATE_appDETACH As Integer = 1
    Public Const STATE_dfuIDLE As Integer = 2
    Public Const STATE_dfuDNLOAD_SYNC As Integer = 3
    Public Const STATE_dfuDNBUSY As Integer = 4
    Public Const STATE_dfuDNLOAD_IDLE As Integer = 5
    Public Const STATE_dfuMANIFEST_SYNC As Integer = 6
    Public Const STATE_dfuMANIFEST As Integer = 7
    Public Const STATE_dfuMANIFEST_WAIT_RESET As Integer = 8
    Public Const STATE_dfuUPLOAD_IDLE As Integer = 9
    Public Const STATE_dfuERROR As Integer = 10

    ''' <summary>
    ''' Must stay in the same order as the STATE_ constants, with one entry for each value from 0
    ''' through 10.
    ''' </summary>
    Public stateArray() As String = New String() {"App. Idle", "App. Detach", "DFU Idle", "DFU Dnload Sync", "DFU Dnload Busy", "DFU Dnload Idle", "DFU Manifest Sync", "DFU Manifest", "DFU Manifest wait reset", "DFU Upload Idle", "DFU Error"}

    ''' <summary>
    ''' Status codes for the byte that GetStatus copies into currentStatus; each value indexes
    ''' statusArray, e.g. STATUS_errVerify = 7 gives "Programmed memory failed verification".
    ''' </summary>
    Public STATUS_OK = 0
    Public STATUS_errTarget = 1
    Public STATUS_errFile = 2
    Public STATUS_errWrite = 3
    Public STATUS_errErase = 4
    Public STATUS_errCheckErased = 5
    Public STATUS_errProg = 6
    Public STATUS_errVerify = 7
    Public STATUS_errAddress = 8
    Public STATUS_errNotdone = 9
    Public STATUS_errFirmware = 10
    Public STATUS_errVendor = 11
    Public STATUS_errUSBR = 12
    Public STATUS_errPOR = 13
    Public STATUS_errUnknown = 14
    Public STATUS_errStalledPKT = 15
    Public STATUS_errCRC = 16

    ''' <summary>
    ''' Seventeen entries, index 0 to 16, one per STATUS_ value in the same order.
    ''' </summary>
    Public statusArray() As String = New String() {"No error condition is present", "File is not targeted for use by this device", "File is for this device but fails some vendor-specific verification state", "Device is unable to write memory", "Memory erase function failed", "Memory erase check failed", "Program memory function failed", "Programmed memory failed verification", "Cannot program memory due to received address that is out of range", "Received DFU_DNLOAD with wLength = 0, but device does not think it has all of the data yet", "Device's firmware is corrupt. It cannot return to run-time (Non DFU) operations", "iString indicates a vendor-specific error", "Device detected unexpected USB reset signaling", "Device detected unexpected power on reset", "Something went wrong, but the device does not know what it was", "Device stalled an unexpected request", "CRC Error"}

    ''' <summary>
    ''' DFU request codes, used both as bRequest in each setup packet and as the index into
    ''' bmRequest for that request's type byte.
    ''' </summary>
    Public Const DFU_DETACH As Integer = 0
    Public Const DFU_DNLOAD As Integer = 1
    Public Const DFU_UPLOAD As Integer = 2
    Public Const DFU_GETSTATUS As Integer = 3
    Public Const DFU_CLRSTATUS As Integer = 4
    Public Const DFU_GETSTATE As Integer = 5
    Public Const DFU_ABORT As Integer = 6
    Public Const PID_GARRETRACode_SN_address As Integer = &H8004000
    ''' <summary>
    ''' Passed as wIndex in every setup packet, so all requests address interface 0.
    ''' </summary>
    Public Const DFU_Interface As Integer = 0

    ''' <summary>
    ''' Indexed by request code: &amp;H21 is a host-to-device class request to an interface and
    ''' &amp;HA1 the device-to-host one, so DNLOAD (1) sends data while GETSTATUS (3) and GETSTATE
    ''' (5) read into the buffer.
    ''' </summary>
    Public bmRequest() As Byte = New Byte() {&H21, &H21, &HA1, &HA1, &H21, &HA1, &H21}
    Public wValue As Short
    Public bRequest As Byte 'DFU_GETSTATE
    ''' <summary>
    ''' Last device state reported; GetState and GetStatus overwrite it, and BUpgrade_Click tests it
    ''' right after each call, before the next status request replaces it.
    ''' </summary>
    Public currentState As Byte
    ''' <summary>
    ''' Updated by GetStatus only when the reported state is not dfuERROR, so after an error report
    ''' it still holds the earlier value.
    ''' </summary>
    Public currentStatus As Byte
    Public timeOut As UInt32
    Public mimatoAddress As UInt32
    Public blocknum As UInt32
    ''' <summary>
    ''' Receives the byte count of each ControlTransfer; Upload uses it to know how many bytes of
    ''' the buffer were filled.
    ''' </summary>
    Public transferred As Short
    ''' <summary>
    ''' Path of the accepted firmware file: set by the FileOk handler, reset to Nothing when a check
    ''' fails, and read by the timer and the upgrade.
    ''' </summary>
    Public strFilename As String
    ''' <summary>
    ''' ElementAddress comes from the file header and is the start address for both the erase loop
    ''' and the download loop.
    ''' </summary>
    Public ElementAddress, ElementSize As UInt32
    Public PID As UInt16
    Public SN, GARRETRACode As UInt32
    Public mPID, mSN, mGARRETRACode As String
    Public MyLogFile = "Upgrade_Log.garretra"
    ''' <summary>
    ''' Set True only when the timer has opened the device; combined with the file check to enable
    ''' BUpgrade.
    ''' </summary>
    Public upgradeEnabled As Boolean = False
    Public Const KBperPage As Integer = 2
    Public allDevices As UsbRegDeviceList
    Public usbRegistry As UsbRegistry

    ''' <summary>
    ''' Running low and high bytes of the table-driven CRC; CRCGeneration updates both for each
    ''' byte, so a caller sets them before feeding the first byte.
    ''' </summary>
    Public CRCLo As Byte
    Public CRCHi As Byte
    ''' <summary>
    ''' An upper bound of 255 gives 256 entries in each table, one per possible index value;
    ''' FillCRCSet fills them.
    ''' </summary>
    Public CRCHiSet(255) As Byte
    Public CRCLoSet(255) As Byte

    ''' <summary>
    ''' Folds one byte into CRCLo and CRCHi. The byte XORed with CRCLo picks a table index, the old
    ''' high byte XORed with CRCHiSet becomes the new low byte, and CRCLoSet becomes the new high
    ''' byte. Example: CRCLo = 0, CRCHi = 0 and byte &amp;H01 give index 1, so CRCLo = &amp;HC1 and
    ''' CRCHi = &amp;HC0. Bytes must be fed in order, after the tables are filled.
    ''' </summary>
    Public Sub CRCGeneration(ByVal CRCMsg As Byte)
        Dim uIndex As UInt16 '/* will index into CRC lookup table */ 

        ' Byte Xor Byte stays within 0 to 255, so the index always falls inside both tables.
        uIndex = CRCLo Xor CRCMsg ' /* calculate the CRC */ 
        CRCLo = CRCHi Xor CRCHiSet(uIndex)
        CRCHi = CRCLoSet(uIndex)
    End Sub

    ''' <summary>
    ''' Writes all 256 entries of both lookup tables; Form1_Load calls it once, so the tables are
    ''' ready before any CRC step.
    ''' </summary>
    Sub FillCRCSet()
        CRCHiSet(0) = &H0
        CRCHiSet(1) = &HC1
        CRCHiSet(2) = &H81
        CRCHiSet(3) = &H40
        CRCHiSet(4) = &H1
        CRCHiSet(5) = &HC0
        CRCHiSet(6) = &H80
        CRCHiSet(7) = &H41
        CRCHiSet(8) = &H1
        CRCHiSet(9) = &HC0
        CRCHiSet(10) = &H80
        CRCHiSet(11) = &H41
        CRCHiSet(12) = &H0
        CRCHiSet(13) = &HC1
        CRCHiSet(14) = &H81
        CRCHiSet(15) = &H40
        CRCHiSet(16) = &H1
        CRCHiSet(17) = &HC0
        CRCHiSet(18) = &H80
        CRCHiSet(19) = &H41
        CRCHiSet(20) = &H0
        CRCHiSet(21) = &HC1
        CRCHiSet(22) = &H81
        CRCHiSet(23) = &H40
        CRCHiSet(24) = &H0
        CRCHiSet(25) = &HC1
        CRCHiSet(26) = &H81
        CRCHiSet(27) = &H40
        CRCHiSet(28) = &H1
        CRCHiSet(29) = &HC0
        CRCHiSet(30) = &H80
        CRCHiSet(31) = &H41
        CRCHiSet(32) = &H1
        CRCHiSet(33) = &HC0
        CRCHiSet(34) = &H80
        CRCHiSet(35) = &H41
        CRCHiSet(36) = &H0
        CRCHiSet(37) = &HC1
        CRCHiSet(38) = &H81
        CRCHiSet(39) = &H40
        CRCHiSet(40) = &H0
        CRCHiSet(41) = &HC1
        CRCHiSet(42) = &H81
        CRCHiSet(43) = &H40
        CRCHiSet(44) = &H1
        CRCHiSet(45) = &HC0
        CRCHiSet(46) = &H80
        CRCHiSet(47) = &H41
        CRCHiSet(48) = &H0
        CRCHiSet(49) = &HC1
        CRCHiSet(50) = &H81
        CRCHiSet(51) = &H40
        CRCHiSet(52) = &H1
        CRCHiSet(53) = &HC0
        CRCHiSet(54) = &H80
        CRCHiSet(55) = &H41
        CRCHiSet(56) = &H1
        CRCHiSet(57) = &HC0
        CRCHiSet(58) = &H80
        CRCHiSet(59) = &H41
        CRCHiSet(60) = &H0
        CRCHiSet(61) = &HC1
        CRCHiSet(62) = &H81
        CRCHiSet(63) = &H40
        CRCHiSet(64) = &H1
        CRCHiSet(65) = &HC0
        CRCHiSet(66) = &H80
        CRCHiSet(67) = &H41
        CRCHiSet(68) = &H0
        CRCHiSet(69) = &HC1
        CRCHiSet(70) = &H81
        CRCHiSet(71) = &H40
        CRCHiSet(72) = &H0
        CRCHiSet(73) = &HC1
        CRCHiSet(74) = &H81
        CRCHiSet(75) = &H40
        CRCHiSet(76) = &H1
        CRCHiSet(77) = &HC0
        CRCHiSet(78) = &H80
        CRCHiSet(79) = &H41
        CRCHiSet(80) = &H0
        CRCHiSet(81) = &HC1
        CRCHiSet(82) = &H81
        CRCHiSet(83) = &H40
        CRCHiSet(84) = &H1
        CRCHiSet(85) = &HC0
        CRCHiSet(86) = &H80
        CRCHiSet(87) = &H41
        CRCHiSet(88) = &H1
        CRCHiSet(89) = &HC0
        CRCHiSet(90) = &H80
        CRCHiSet(91) = &H41
        CRCHiSet(92) = &H0
        CRCHiSet(93) = &HC1
        CRCHiSet(94) = &H81
        CRCHiSet(95) = &H40
        CRCHiSet(96) = &H0
        CRCHiSet(97) = &HC1
        CRCHiSet(98) = &H81
        CRCHiSet(99) = &H40
        CRCHiSet(100) = &H1
        CRCHiSet(101) = &HC0
        CRCHiSet(102) = &H80
        CRCHiSet(103) = &H41
        CRCHiSet(104) = &H1
        CRCHiSet(105) = &HC0
        CRCHiSet(106) = &H80
        CRCHiSet(107) = &H41
        CRCHiSet(108) = &H0
        CRCHiSet(109) = &HC1
        CRCHiSet(110) = &H81
        CRCHiSet(111) = &H40
        CRCHiSet(112) = &H1
        CRCHiSet(113) = &HC0
        CRCHiSet(114) = &H80
        CRCHiSet(115) = &H41
        CRCHiSet(116) = &H0
        CRCHiSet(117) = &HC1
        CRCHiSet(118) = &H81
        CRCHiSet(119) = &H40
        CRCHiSet(120) = &H0
        CRCHiSet(121) = &HC1
        CRCHiSet(122) = &H81
        CRCHiSet(123) = &H40
        CRCHiSet(124) = &H1
        CRCHiSet(125) = &HC0
        CRCHiSet(126) = &H80
        CRCHiSet(127) = &H41
        CRCHiSet(128) = &H1
        CRCHiSet(129) = &HC0
        CRCHiSet(130) = &H80
        CRCHiSet(131) = &H41
        CRCHiSet(132) = &H0
        CRCHiSet(133) = &HC1
        CRCHiSet(134) = &H81
        CRCHiSet(135) = &H40
        CRCHiSet(136) = &H0
        CRCHiSet(137) = &HC1
        CRCHiSet(138) = &H81
        CRCHiSet(139) = &H40
        CRCHiSet(140) = &H1
        CRCHiSet(141) = &HC0
        CRCHiSet(142) = &H80
        CRCHiSet(143) = &H41
        CRCHiSet(144) = &H0
        CRCHiSet(145) = &HC1
        CRCHiSet(146) = &H81
        CRCHiSet(147) = &H40
        CRCHiSet(148) = &H1
        CRCHiSet(149) = &HC0
        CRCHiSet(150) = &H80
        CRCHiSet(151) = &H41
        CRCHiSet(152) = &H1
        CRCHiSet(153) = &HC0
        CRCHiSet(154) = &H80
        CRCHiSet(155) = &H41
        CRCHiSet(156) = &H0
        CRCHiSet(157) = &HC1
        CRCHiSet(158) = &H81
        CRCHiSet(159) = &H40
        CRCHiSet(160) = &H0
        CRCHiSet(161) = &HC1
        CRCHiSet(162) = &H81
        CRCHiSet(163) = &H40
        CRCHiSet(164) = &H1
        CRCHiSet(165) = &HC0
        CRCHiSet(166) = &H80
        CRCHiSet(167) = &H41
        CRCHiSet(168) = &H1
        CRCHiSet(169) = &HC0
        CRCHiSet(170) = &H80
        CRCHiSet(171) = &H41
        CRCHiSet(172) = &H0
        CRCHiSet(173) = &HC1
        CRCHiSet(174) = &H81
        CRCHiSet(175) = &H40
        CRCHiSet(176) = &H1
        CRCHiSet(177) = &HC0
        CRCHiSet(178) = &H80
        CRCHiSet(179) = &H41
        CRCHiSet(180) = &H0
        CRCHiSet(181) = &HC1
        CRCHiSet(182) = &H81
        CRCHiSet(183) = &H40
        CRCHiSet(184) = &H0
        CRCHiSet(185) = &HC1
        CRCHiSet(186) = &H81
        CRCHiSet(187) = &H40
        CRCHiSet(188) = &H1
        CRCHiSet(189) = &HC0
        CRCHiSet(190) = &H80
        CRCHiSet(191) = &H41
        CRCHiSet(192) = &H0
        CRCHiSet(193) = &HC1
        CRCHiSet(194) = &H81
        CRCHiSet(195) = &H40
        CRCHiSet(196) = &H1
        CRCHiSet(197) = &HC0
        CRCHiSet(198) = &H80
        CRCHiSet(199) = &H41
        CRCHiSet(200) = &H1
        CRCHiSet(201) = &HC0
        CRCHiSet(202) = &H80
        CRCHiSet(203) = &H41
        CRCHiSet(204) = &H0
        CRCHiSet(205) = &HC1
        CRCHiSet(206) = &H81
        CRCHiSet(207) = &H40
        CRCHiSet(208) = &H1
        CRCHiSet(209) = &HC0
        CRCHiSet(210) = &H80
        CRCHiSet(211) = &H41
        CRCHiSet(212) = &H0
        CRCHiSet(213) = &HC1
        CRCHiSet(214) = &H81
        CRCHiSet(215) = &H40
        CRCHiSet(216) = &H0
        CRCHiSet(217) = &HC1
        CRCHiSet(218) = &H81
        CRCHiSet(219) = &H40
        CRCHiSet(220) = &H1
        CRCHiSet(221) = &HC0
        CRCHiSet(222) = &H80
        CRCHiSet(223) = &H41
        CRCHiSet(224) = &H1
        CRCHiSet(225) = &HC0
        CRCHiSet(226) = &H80
        CRCHiSet(227) = &H41
        CRCHiSet(228) = &H0
        CRCHiSet(229) = &HC1
        CRCHiSet(230) = &H81
        CRCHiSet(231) = &H40
        CRCHiSet(232) = &H0
        CRCHiSet(233) = &HC1
        CRCHiSet(234) = &H81
        CRCHiSet(235) = &H40
        CRCHiSet(236) = &H1
        CRCHiSet(237) = &HC0
        CRCHiSet(238) = &H80
        CRCHiSet(239) = &H41
        CRCHiSet(240) = &H0
        CRCHiSet(241) = &HC1
        CRCHiSet(242) = &H81
        CRCHiSet(243) = &H40
        CRCHiSet(244) = &H1
        CRCHiSet(245) = &HC0
        CRCHiSet(246) = &H80
        CRCHiSet(247) = &H41
        CRCHiSet(248) = &H1
        CRCHiSet(249) = &HC0
        CRCHiSet(250) = &H80
        CRCHiSet(251) = &H41
        CRCHiSet(252) = &H0
        CRCHiSet(253) = &HC1
        CRCHiSet(254) = &H81
        CRCHiSet(255) = &H40

        ' Second table, read by CRCGeneration to produce the new high byte.
        CRCLoSet(0) = &H0
        CRCLoSet(1) = &HC0
        CRCLoSet(2) = &HC1
        CRCLoSet(3) = &H1
        CRCLoSet(4) = &HC3
        CRCLoSet(5) = &H3
        CRCLoSet(6) = &H2
        CRCLoSet(7) = &HC2
        CRCLoSet(8) = &HC6
        CRCLoSet(9) = &H6
        CRCLoSet(10) = &H7
        CRCLoSet(11) = &HC7
        CRCLoSet(12) = &H5
        CRCLoSet(13) = &HC5
        CRCLoSet(14) = &HC4
        CRCLoSet(15) = &H4
        CRCLoSet(16) = &HCC
        CRCLoSet(17) = &HC
        CRCLoSet(18) = &HD
        CRCLoSet(19) = &HCD
        CRCLoSet(20) = &HF
        CRCLoSet(21) = &HCF
        CRCLoSet(22) = &HCE
        CRCLoSet(23) = &HE
        CRCLoSet(24) = &HA
        CRCLoSet(25) = &HCA
        CRCLoSet(26) = &HCB
        CRCLoSet(27) = &HB
        CRCLoSet(28) = &HC9
        CRCLoSet(29) = &H9
        CRCLoSet(30) = &H8
        CRCLoSet(31) = &HC8
        CRCLoSet(32) = &HD8
        CRCLoSet(33) = &H18
        CRCLoSet(34) = &H19
        CRCLoSet(35) = &HD9
        CRCLoSet(36) = &H1B
        CRCLoSet(37) = &HDB
        CRCLoSet(38) = &HDA
        CRCLoSet(39) = &H1A
        CRCLoSet(40) = &H1E
        CRCLoSet(41) = &HDE
        CRCLoSet(42) = &HDF
        CRCLoSet(43) = &H1F
        CRCLoSet(44) = &HDD
        CRCLoSet(45) = &H1D
        CRCLoSet(46) = &H1C
        CRCLoSet(47) = &HDC
        CRCLoSet(48) = &H14
        CRCLoSet(49) = &HD4
        CRCLoSet(50) = &HD5
        CRCLoSet(51) = &H15
        CRCLoSet(52) = &HD7
        CRCLoSet(53) = &H17
        CRCLoSet(54) = &H16
        CRCLoSet(55) = &HD6
        CRCLoSet(56) = &HD2
        CRCLoSet(57) = &H12
        CRCLoSet(58) = &H13
        CRCLoSet(59) = &HD3
        CRCLoSet(60) = &H11
        CRCLoSet(61) = &HD1
        CRCLoSet(62) = &HD0
        CRCLoSet(63) = &H10
        CRCLoSet(64) = &HF0
        CRCLoSet(65) = &H30
        CRCLoSet(66) = &H31
        CRCLoSet(67) = &HF1
        CRCLoSet(68) = &H33
        CRCLoSet(69) = &HF3
        CRCLoSet(70) = &HF2
        CRCLoSet(71) = &H32
        CRCLoSet(72) = &H36
        CRCLoSet(73) = &HF6
        CRCLoSet(74) = &HF7
        CRCLoSet(75) = &H37
        CRCLoSet(76) = &HF5
        CRCLoSet(77) = &H35
        CRCLoSet(78) = &H34
        CRCLoSet(79) = &HF4
        CRCLoSet(80) = &H3C
        CRCLoSet(81) = &HFC
        CRCLoSet(82) = &HFD
        CRCLoSet(83) = &H3D
        CRCLoSet(84) = &HFF
        CRCLoSet(85) = &H3F
        CRCLoSet(86) = &H3E
        CRCLoSet(87) = &HFE
        CRCLoSet(88) = &HFA
        CRCLoSet(89) = &H3A
        CRCLoSet(90) = &H3B
        CRCLoSet(91) = &HFB
        CRCLoSet(92) = &H39
        CRCLoSet(93) = &HF9
        CRCLoSet(94) = &HF8
        CRCLoSet(95) = &H38
        CRCLoSet(96) = &H28
        CRCLoSet(97) = &HE8
        CRCLoSet(98) = &HE9
        CRCLoSet(99) = &H29
        CRCLoSet(100) = &HEB
        CRCLoSet(101) = &H2B
        CRCLoSet(102) = &H2A
        CRCLoSet(103) = &HEA
        CRCLoSet(104) = &HEE
        CRCLoSet(105) = &H2E
        CRCLoSet(106) = &H2F
        CRCLoSet(107) = &HEF
        CRCLoSet(108) = &H2D
        CRCLoSet(109) = &HED
        CRCLoSet(110) = &HEC
        CRCLoSet(111) = &H2C
        CRCLoSet(112) = &HE4
        CRCLoSet(113) = &H24
        CRCLoSet(114) = &H25
        CRCLoSet(115) = &HE5
        CRCLoSet(116) = &H27
        CRCLoSet(117) = &HE7
        CRCLoSet(118) = &HE6
        CRCLoSet(119) = &H26
        CRCLoSet(120) = &H22
        CRCLoSet(121) = &HE2
        CRCLoSet(122) = &HE3
        CRCLoSet(123) = &H23
        CRCLoSet(124) = &HE1
        CRCLoSet(125) = &H21
        CRCLoSet(126) = &H20
        CRCLoSet(127) = &HE0
        CRCLoSet(128) = &HA0
        CRCLoSet(129) = &H60
        CRCLoSet(130) = &H61
        CRCLoSet(131) = &HA1
        CRCLoSet(132) = &H63
        CRCLoSet(133) = &HA3
        CRCLoSet(134) = &HA2
        CRCLoSet(135) = &H62
        CRCLoSet(136) = &H66
        CRCLoSet(137) = &HA6
        CRCLoSet(138) = &HA7
        CRCLoSet(139) = &H67
        CRCLoSet(140) = &HA5
        CRCLoSet(141) = &H65
        CRCLoSet(142) = &H64
        CRCLoSet(143) = &HA4
        CRCLoSet(144) = &H6C
        CRCLoSet(145) = &HAC
        CRCLoSet(146) = &HAD
        CRCLoSet(147) = &H6D
        CRCLoSet(148) = &HAF
        CRCLoSet(149) = &H6F
        CRCLoSet(150) = &H6E
        CRCLoSet(151) = &HAE
        CRCLoSet(152) = &HAA
        CRCLoSet(153) = &H6A
        CRCLoSet(154) = &H6B
        CRCLoSet(155) = &HAB
        CRCLoSet(156) = &H69
        CRCLoSet(157) = &HA9
        CRCLoSet(158) = &HA8
        CRCLoSet(159) = &H68
        CRCLoSet(160) = &H78
        CRCLoSet(161) = &HB8
        CRCLoSet(162) = &HB9
        CRCLoSet(163) = &H79
        CRCLoSet(164) = &HBB
        CRCLoSet(165) = &H7B
        CRCLoSet(166) = &H7A
        CRCLoSet(167) = &HBA
        CRCLoSet(168) = &HBE
        CRCLoSet(169) = &H7E
        CRCLoSet(170) = &H7F
        CRCLoSet(171) = &HBF
        CRCLoSet(172) = &H7D
        CRCLoSet(173) = &HBD
        CRCLoSet(174) = &HBC
        CRCLoSet(175) = &H7C
        CRCLoSet(176) = &HB4
        CRCLoSet(177) = &H74
        CRCLoSet(178) = &H75
        CRCLoSet(179) = &HB5
        CRCLoSet(180) = &H77
        CRCLoSet(181) = &HB7
        CRCLoSet(182) = &HB6
        CRCLoSet(183) = &H76
        CRCLoSet(184) = &H72
        CRCLoSet(185) = &HB2
        CRCLoSet(186) = &HB3
        CRCLoSet(187) = &H73
        CRCLoSet(188) = &HB1
        CRCLoSet(189) = &H71
        CRCLoSet(190) = &H70
        CRCLoSet(191) = &HB0
        CRCLoSet(192) = &H50
        CRCLoSet(193) = &H90
        CRCLoSet(194) = &H91
        CRCLoSet(195) = &H51
        CRCLoSet(196) = &H93
        CRCLoSet(197) = &H53
        CRCLoSet(198) = &H52
        CRCLoSet(199) = &H92
        CRCLoSet(200) = &H96
        CRCLoSet(201) = &H56
        CRCLoSet(202) = &H57
        CRCLoSet(203) = &H97
        CRCLoSet(204) = &H55
        CRCLoSet(205) = &H95
        CRCLoSet(206) = &H94
        CRCLoSet(207) = &H54
        CRCLoSet(208) = &H9C
        CRCLoSet(209) = &H5C
        CRCLoSet(210) = &H5D
        CRCLoSet(211) = &H9D
        CRCLoSet(212) = &H5F
        CRCLoSet(213) = &H9F
        CRCLoSet(214) = &H9E
        CRCLoSet(215) = &H5E
        CRCLoSet(216) = &H5A
        CRCLoSet(217) = &H9A
        CRCLoSet(218) = &H9B
        CRCLoSet(219) = &H5B
        CRCLoSet(220) = &H99
        CRCLoSet(221) = &H59
        CRCLoSet(222) = &H58
        CRCLoSet(223) = &H98
        CRCLoSet(224) = &H88
        CRCLoSet(225) = &H48
        CRCLoSet(226) = &H49
        CRCLoSet(227) = &H89
        CRCLoSet(228) = &H4B
        CRCLoSet(229) = &H8B
        CRCLoSet(230) = &H8A
        CRCLoSet(231) = &H4A
        CRCLoSet(232) = &H4E
        CRCLoSet(233) = &H8E
        CRCLoSet(234) = &H8F
        CRCLoSet(235) = &H4F
        CRCLoSet(236) = &H8D
        CRCLoSet(237) = &H4D
        CRCLoSet(238) = &H4C
        CRCLoSet(239) = &H8C
        CRCLoSet(240) = &H44
        CRCLoSet(241) = &H84
        CRCLoSet(242) = &H85
        CRCLoSet(243) = &H45
        CRCLoSet(244) = &H87
        CRCLoSet(245) = &H47
        CRCLoSet(246) = &H46
        CRCLoSet(247) = &H86
        CRCLoSet(248) = &H82
        CRCLoSet(249) = &H42
        CRCLoSet(250) = &H43
        CRCLoSet(251) = &H83
        CRCLoSet(252) = &H41
        CRCLoSet(253) = &H81
        CRCLoSet(254) = &H80
        CRCLoSet(255) = &H40
    End Sub


    ''' <summary>
    ''' Shared handle, opened by the timer and used by every DFU command below; calling a command
    ''' while it is Nothing throws, which the upgrade's outer Catch handles.
    ''' </summary>
    Public Shared MyUsbDevice As UsbDevice                 ' USB device

    ''' <summary>
    ''' Fills the CRC lookup tables once, at form load, before any other handler could need them.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Reset Crc
        FillCRCSet()
    End Sub

    ''' <summary>
    ''' Presets the name and filter and shows the dialog; the result is not read here, because
    ''' acceptance is handled in OpenFileDialog1_FileOk, which fires only when the user confirms a
    ''' file.
    ''' </summary>
    Private Sub BOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BOpen.Click
        OpenFileDialog1.FileName = "File.garretra"
        OpenFileDialog1.Filter = "GARRETRA Files(*.garretra)|*.garretra"

        OpenFileDialog1.ShowDialog()
    End Sub

    ''' <summary>
    ''' Matches on vendor ID &amp;H227C and product ID &amp;HFFFF, in that argument order;
    ''' OpenUsbDevice uses it on each tick while no device is open.
    ''' </summary>
    Public Shared MyUsbFinder As New UsbDeviceFinder(&H227C, &HFFFF)

    ''' <summary>
    ''' Keeps the connection and the button state current on each tick. It opens the device when
    ''' none is open, closes it when it reports no configurations, and shows the not-found state
    ''' when no WinUSB device is listed. Any exception, including one from a failed open, lands in
    ''' the outer Catch, which shows the same not-found state and disables the button.
    ''' </summary>
    Private Sub FindUSB_DFU_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindUSB_DFU.Tick
        '******************************************************************
        ' If the device is open and ready
        Try
            ' Counts every WinUSB device on the system, not only matching ones, so a count above
            ' zero does not by itself mean the target is present.
            If UsbDevice.AllWinUsbDevices.Count > 0 Then

                If (MyUsbDevice Is Nothing) OrElse (Not MyUsbDevice.IsOpen) Then
                    ' If OpenUsbDevice yields Nothing, reading IsOpen below throws, and the outer
                    ' Catch turns that into the not-found display.
                    MyUsbDevice = UsbDevice.OpenUsbDevice(MyUsbFinder)

                    If MyUsbDevice.IsOpen Then
                        Label2.Text = MyUsbDevice.Info.ProductString
                        ' This is the only place upgradeEnabled becomes True; every other path
                        ' clears it.
                        upgradeEnabled = True
                        Label2.ForeColor = Color.Green
                    Else
                        Label2.Text = "error"
                        upgradeEnabled = False
                        Label2.ForeColor = Color.Red
                    End If

                    ' Free usb resourses. 
                    'This is necessary for libusb-1.0 
                    UsbDevice.Exit()

                Else
                    ' An open handle with zero configurations is treated as gone: the button is
                    ' disabled and the handle closed, so the next tick takes the open branch
                    ' again.
                    If MyUsbDevice.Configs.Count = 0 Then
                        upgradeEnabled = False
                        Label2.ForeColor = Color.Red

                        Try
                            MyUsbDevice.Close()
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Else
                ' Reached when no WinUSB device is listed; the progress bar is cleared so a
                ' finished upgrade no longer shows.
                Label2.Text = "No GARRETRA device found"
                ProgressBar1.Value = 0
                upgradeEnabled = False
                Label2.ForeColor = Color.Red
                ' Close is wrapped because MyUsbDevice may be Nothing or already closed at this
                ' point.
                Try
                    MyUsbDevice.Close()
                Catch ex As Exception

                End Try
            End If

            ' File.Exists returns False for Nothing, so the button stays disabled until a file has
            ' been accepted.
            If (upgradeEnabled And File.Exists(strFilename)) Then
                BUpgrade.Enabled = True
            Else
                BUpgrade.Enabled = False
            End If
        Catch ex As Exception
            Label2.Text = "No GARRETRA device found"
            ProgressBar1.Value = 0
            upgradeEnabled = False
            Label2.ForeColor = Color.Red
            BUpgrade.Enabled = False
            Try
                MyUsbDevice.Close()
            Catch ex2 As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Erases and reprograms the element in three stages that share one buffer and the file reader.
    ''' It brings the device to dfuIDLE, erases two pages per command, returns to dfuIDLE, then
    ''' sends the data packet by packet. Each failure jumps to an error label or exits. Every exit,
    ''' Exit Sub included, still runs Finally, which restarts the timer, and leaving the Using
    ''' blocks closes the file.
    ''' </summary>
    Private Sub BUpgrade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BUpgrade.Click
        ' No detection tick and no second click while the upgrade runs; the tick after it sets the
        ' button again.
        FindUSB_DFU.Stop()
        BUpgrade.Enabled = False

        Try
            Dim id As Integer
            Dim packetSize As UInt32
            id = 2                          'transfer ID for dfu = 2
            ' Bytes per data packet; this also sizes buffer, which all the control
            ' transfers below use.
            packetSize = 1010
            ' PacketsNum and PacketsExtra split the element into 1010-byte packets, TotalPages
            ' counts 1024-byte pages for erasing, Address tracks the device address and Index the
            ' progress.
            Dim PacketsNum, PacketsExtra, ElementLength, Index, TotalPages, Address, PageSize As UInt32
            ' 1024-byte pages; each erase command advances two of them.
            PageSize = &H400
            ' VB takes the upper bound here, so buffer holds 1010 bytes.
            Dim buffer(packetSize - 1) As Byte
            ' code serves as the counter of both For loops and, after the erase loop, as a
            ' completion marker.
            Dim code As Integer = 0

            ' Opened read-only and disposed on every way out of the Using blocks, including GoTo
            ' and Exit Sub.
            Using FileStream = New FileStream(strFilename, FileMode.Open, FileAccess.Read)
                Using MyBinaryReader = New BinaryReader(FileStream)

                    ' The element start address and length are two little-endian Int32 values at a
                    ' fixed offset. The data that follows starts at byte 293 (285 + 4 + 4), which
                    ' is where the download loop reads from.
                    FileStream.Seek(285, SeekOrigin.Begin)

                    ElementAddress = MyBinaryReader.ReadInt32()
                    ElementLength = MyBinaryReader.ReadInt32()

                    Address = ElementAddress
                    ' Example: ElementLength 5000 gives PacketsNum 4 and PacketsExtra 960, so the
                    ' download loop (code 0 to 4) sends four 1010-byte packets and one 960-byte
                    ' packet.
                    PacketsNum = ElementLength \ packetSize
                    PacketsExtra = ElementLength Mod packetSize
                    ' Rounds up to whole pages: 5000 bytes is 4 full pages plus a partial one, so
                    ' TotalPages = 5.
                    TotalPages = (ElementLength \ PageSize) + IIf((ElementLength Mod PageSize) > 0, 1, 0)

                    ' An exact multiple leaves no remainder, so the last full packet becomes the
                    ' extra one; e.g. 2020 bytes gives PacketsNum 1 and PacketsExtra 1010, still
                    ' two packets.
                    If (PacketsExtra = 0) Then
                        PacketsNum = PacketsNum - 1
                        PacketsExtra = packetSize
                    End If

                    ' One more than the page-rounded size; the erase stage recomputes it before it
                    ' is used.
                    ProgressBar1.Maximum = (TotalPages * PageSize) + 1

                    'Check DFU Mode
                    Do
                        ' Repeats until the device reports dfuIDLE: an error state is cleared, any
                        ' other state is aborted, and the state is read again. A failed GetState
                        ' transfer goes to the label that closes the device.
                        If (Not GetState(buffer)) Then GoTo No_VALID_MODE

                        If (currentState = STATE_dfuERROR) Then    ' Error occured
                            ' A failed clear ends the upgrade here, since an error state that
                            ' cannot be cleared would keep the loop from ever reaching dfuIDLE.
                            If (Not ClearStatus(buffer)) Then      'Try to reset to be ready for reprogramming
                                WriteError()
                                Exit Sub
                            End If
                        ElseIf (currentState = STATE_dfuIDLE) Then  'Ready to start, DFU mode
                            Exit Do
                        Else
                            ' Any other state, e.g. dfuDNLOAD_IDLE, is aborted and then read again
                            ' on the next pass.
                            AbortToIdle(buffer)
                        End If
                    Loop

                    'DFU Mode is set to Idle 

                    'Erase Loop
                    Index = 0
                    ProgressBar1.Value = Index
                    myStatusi.Text = "Erasing ..."
                    StatusStrip1.Refresh()

                    ' Mod binds tighter than +, so an odd page count is rounded up to even: 5
                    ' pages become 6, giving a maximum of 6 * 1024 + 1 = 6145, which matches the
                    ' two pages each command covers.
                    ProgressBar1.Maximum = ((TotalPages + TotalPages Mod 2) * PageSize) + 1

                    ' One erase command per two pages, e.g. Ceiling(5 / 2) = 3 commands for 5
                    ' pages; TotalPages / 2 is a Double division, so Ceiling rounds an odd count
                    ' up.
                    For code = 0 To Math.Ceiling(TotalPages / 2) - 1
                        ' After each erase command the device must report dfuDNBUSY and then
                        ' dfuDNLOAD_IDLE. AndAlso runs the two GetStatus calls in order, each
                        ' updating currentState before its comparison and each sleeping for the
                        ' poll time the device returns.
                        If (EraseSector(Address, buffer)) Then
                            'Increment 2 pages (2x 1024 Bytes)

                            If (GetStatus(buffer) AndAlso (currentState = STATE_dfuDNBUSY) AndAlso GetStatus(buffer) AndAlso currentState = STATE_dfuDNLOAD_IDLE) Then
                                ' Advances 2048 bytes per command, matching the two pages erased;
                                ' Download2 resets Address from ElementAddress afterwards.
                                Address += 2 * PageSize
                                Index += 2 * PageSize
                                ProgressBar1.Value = Index
                                ProgressBar1.Refresh()
                                ' DoEvents keeps the form painting during the loop.
                                Application.DoEvents()
                            Else
                                code = Integer.MaxValue
                                WriteError()
                                Exit Sub
                            End If
                        Else
                            code = Integer.MaxValue
                            WriteError()
                            Exit Sub
                        End If
                    Next

                    'Check if the Memory is erased 
                    If (code = Math.Ceiling(TotalPages / 2)) Then

                        ' A For loop that runs to the end leaves its counter one past the last
                        ' value, equal to the command count, e.g. 3 for 5 pages; the abort then
                        ' brings the device out of dfuDNLOAD_IDLE before the next stage.
                        AbortToIdle(buffer)
                        myStatusi.Text = "Memory Erased successfully !"
                        StatusStrip1.Refresh()
                    End If
' Jumps over the label below, which is entered only from the two mode checks.
GoTo Download2

' Reached when a GetState transfer fails in either mode check; the device is closed so the next
' timer tick reopens it, and Exit Sub still runs Finally.
No_VALID_MODE:
                    myStatusi.Text = "No valid mode !!!!!!!!"
                    StatusStrip1.Refresh()
                    Try
                        MyUsbDevice.Close()

                    Catch ex As Exception

                    End Try
                    Exit Sub

Download2:
                    ' Address is moved back to the element start because the erase loop advanced it
                    ' past the range.
                    id = 2
                    packetSize = 1010
                    Address = ElementAddress

                    'Check DFU Mode
                    Do
                        ' Same mode check as before erasing, except that the result of ClearStatus
                        ' is ignored and the state is simply read again.
                        If (Not GetState(buffer)) Then GoTo No_VALID_MODE

                        If (currentState = STATE_dfuERROR) Then    ' Error occured
                            ClearStatus(buffer)                    'Try to reset to be ready for reprogramming
                        ElseIf (currentState = STATE_dfuIDLE) Then  'Ready to start, DFU mode
                            Exit Do
                        Else
                            AbortToIdle(buffer)
                        End If
                    Loop

                    'DFU Mode is set to Idle 

                    'Download Loop
                    Index = 0
                    ProgressBar1.Value = Index
                    ' Example: 5000 bytes gives 4 * 1010 + 960 = 5000, the total that Index
                    ' reaches after the last packet.
                    ProgressBar1.Maximum = PacketsNum * packetSize + PacketsExtra
                    ' code runs from 0 to PacketsNum inclusive, so PacketsNum + 1 packets are
                    ' sent, and the last one uses PacketsExtra.
                    For code = 0 To PacketsNum

                        ' Each packet is preceded by an address command, after which the device
                        ' must report dfuDNBUSY and then dfuDNLOAD_IDLE before the data goes out.
                        If (SetToAddress(Address, buffer)) Then

                            myStatusi.Text = "Firmware is upgrading ..."
                            StatusStrip1.Refresh()

                            If (GetStatus(buffer) AndAlso (currentState = STATE_dfuDNBUSY)) Then
                                If (GetStatus(buffer) AndAlso (currentState = STATE_dfuDNLOAD_IDLE)) Then
                                    ' Only the last packet changes packetSize, so the progress
                                    ' maximum set above was computed with 1010.
                                    If (code = PacketsNum) Then
                                        packetSize = PacketsExtra
                                    End If
                                    ' The packet is read into buffer, which keeps its 1010 bytes for
                                    ' the status reads that follow a short last packet.
                                    MyBinaryReader.Read(buffer, 0, packetSize)

                                    ' id goes out as wValue and packetSize as wLength.
                                    If (Download(buffer, id, packetSize)) Then
                                        'Increment Packet Size of the code 
                                        Address = Address + packetSize - 2 'Increament to  packetSize but the first byte (Content the Command 1010) is send as 1011 !!!! So the Address start with 2 bytes Offset 1011  and 1012 looses one byte 
                                        ' Index counts file bytes, so it grows by the whole
                                        ' packetSize, unlike Address: a full packet adds 1010 to
                                        ' Index and 1008 to Address.
                                        Index += packetSize

                                        ProgressBar1.Value = Index
                                        ProgressBar1.Refresh()
                                        Application.DoEvents()

                                        ' If the device reports dfuDNBUSY and then dfuDNLOAD_IDLE,
                                        ' it is aborted back to idle before the next address
                                        ' command; a failed second status read is treated as an
                                        ' error.
                                        If (GetStatus(buffer)) Then
                                            If (currentState = STATE_dfuDNBUSY) Then
                                                If (Not GetStatus(buffer)) Then GoTo DFU_ERROR
                                                If (currentState = STATE_dfuDNLOAD_IDLE) Then
                                                    AbortToIdle(buffer)
                                                End If
                                            End If

                                            ' After the last packet come two more status reads,
                                            ' then a zero-length DNLOAD with wValue 0 (the same
                                            ' request Manifest sends), and a final status read,
                                            ' followed by the success text.
                                            If (code = PacketsNum) Then
                                                'End of Download
                                                GetStatus(buffer)
                                                GetStatus(buffer)

                                                Download(buffer, 0, 0)

                                                GetStatus(buffer)
                                                myStatusi.Text = "Firmware upgraded successfully !"
                                                StatusStrip1.Refresh()

                                            End If
                                        Else
                                            GoTo DFU_ERROR
                                        End If
                                    Else
                                        GoTo DFU_ERROR
                                    End If

                                Else
                                    GoTo DFU_ERROR
                                End If

                            Else
                                GoTo DFU_ERROR
                            End If
                        Else
' Shared target of every failure in the download loop; Exit For leaves the loop, and the Using
' blocks then close the file.
DFU_ERROR:
                            code = 255
                            WriteError()
                            Exit For
                        End If

                    Next

                End Using
            End Using
        Catch ex As Exception
            ' Any exception from the file, the reader or a transfer ends up here; the device is
            ' closed so the next timer tick starts over.
            myStatusi.Text = "Fatal Error !!"
            StatusStrip1.Refresh()
            Try
                MyUsbDevice.Close()
            Catch ex2 As Exception

            End Try
        Finally
            ' Runs on every exit path, so detection resumes and the next tick recomputes
            ' BUpgrade.Enabled.
            FindUSB_DFU.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Validates the chosen file before keeping it. GetCrc32 over the stream must return 0, and
    ''' marker text at offsets 0 and 11, a &amp;H1695 word 12 bytes before the end and marker text 8
    ''' bytes before the end must all match. Any mismatch reaches the rejection branch, which clears
    ''' strFilename so the timer keeps BUpgrade disabled. On success the product name is shown in
    ''' the status bar.
    ''' </summary>
    Private Sub OpenFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        Dim CRC As New CRC32
        Dim Garretra2Firmware As Boolean = False

        ' Stored before validation; the rejection branch sets it back to Nothing.
        strFilename = OpenFileDialog1.FileName
        ProgressBar1.Value = 0

        'Exclude the CRC from the Verification of the integrity 
        Using FileStream2 = New FileStream(strFilename, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
            ' Each read below is preceded by a Seek, so the stream position GetCrc32 leaves behind
            ' does not matter.
            If CRC.GetCrc32(FileStream2) = 0 Then
                Dim myStr As String
                ' Check if this file is a GARRETRA firmware

                Using myBR = New BinaryReader(FileStream2)

                    FileStream2.Seek(0, SeekOrigin.Begin)
                    'Check if the file is a GARRETRA file
                    myStr = New String(myBR.ReadChars(5))
                    ' Leaving the Using by GoTo disposes myBR, and with it FileStream2, before the
                    ' rejection text is set.
                    If (myStr <> "SASLT") Then GoTo ExitGarretra2Firmware

                    FileStream2.Seek(11, SeekOrigin.Begin)
                    'Check if this file is for the SASTAR device
                    myStr = New String(myBR.ReadChars(6))
                    If (myStr <> "SASTAR") Then GoTo ExitGarretra2Firmware

                    'Check if this file is not corrupted 
                    FileStream2.Seek(-12, SeekOrigin.End)
                    ' ReadUInt16 is little-endian, so the two bytes in the file must be &H95
                    ' followed by &H16.
                    If (myBR.ReadUInt16() <> &H1695) Then GoTo ExitGarretra2Firmware

                    ' Check if this a Firmware upgrade file
                    FileStream2.Seek(-8, SeekOrigin.End)
                    myStr = New String(myBR.ReadChars(3))
                    If (myStr <> "GAR") Then GoTo ExitGarretra2Firmware

                End Using

                ' Reached only when every check has passed; disposing myBR has already closed
                ' FileStream2, which is why the name is read through a new stream.
                Garretra2Firmware = True
            Else
' Entered from the Else of the CRC test and by GoTo from each marker check.
ExitGarretra2Firmware:
                myStatusi.Text = "This file is incorrect"
                strFilename = Nothing
            End If

        End Using

        If (Garretra2Firmware) Then
            Dim productName As String

            'Display the Product name
            Using FileStream3 = New FileStream(strFilename, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
                Using myBR2 = New BinaryReader(FileStream3)
                    ' The name is a fixed 255-character field starting at byte 22.
                    FileStream3.Seek(22, SeekOrigin.Begin)
                    productName = New String(myBR2.ReadChars(255))
                    ' The field must contain a NUL within those 255 characters; otherwise IndexOf
                    ' returns -1 and Substring throws.
                    myStatusi.Text = "GARRETRA file named:   '" + productName.Substring(0, productName.IndexOf(Chr(0))) + "'   is opened !!"
                End Using
            End Using
        End If

    End Sub

#Region "DFU Commands "

    ''' <summary>
    ''' Reads the one-byte bState. currentState is taken from buffer(0) even when the transfer fails,
    ''' so on False it holds whatever the buffer already had.
    ''' </summary>
    Private Function GetState(ByRef buffer As Byte()) As Boolean
        GetState = MyUsbDevice.ControlTransfer(New UsbSetupPacket(bmRequest(DFU_GETSTATE), DFU_GETSTATE, 0, DFU_Interface, 0), buffer, 1, transferred)
        currentState = buffer(0)
    End Function

    ''' <summary>
    ''' Reads the six-byte status: buffer(0) is the status code, buffer(1) to buffer(3) the poll
    ''' timeout in milliseconds, buffer(4) the state. Unless the state is dfuERROR, it stores the
    ''' status code and sleeps for the poll timeout, so callers wait the reported time before their
    ''' next request. The result is False only when the transfer fails.
    ''' </summary>
    Private Function GetStatus(ByRef buffer As Byte()) As Boolean
        GetStatus = MyUsbDevice.ControlTransfer(New UsbSetupPacket(bmRequest(DFU_GETSTATUS), DFU_GETSTATUS, 0, DFU_Interface, 0), buffer, 6, transferred)

        If (GetStatus) Then
            currentState = buffer(4)

            If (currentState <> STATE_dfuERROR) Then
                currentStatus = buffer(0)   'OK
                ' A 24-bit little-endian value: bytes &H10, &H01, &H00 give 16 + 256 = 272 ms.
                Dim milliseconds As UInt32 = buffer(1) + (CUInt(buffer(2)) << 8) + (CUInt(buffer(3)) << 16)

                ' Values over 100 ms are shown in a message box, which blocks until it is closed;
                ' only then does the sleep start.
                If (milliseconds > 100) Then
                    MsgBox(milliseconds.ToString)
                End If

                Threading.Thread.Sleep(milliseconds)

            End If
        Else
            GetStatus = False
        End If

    End Function

    ''' <summary>
    ''' Zero-length ABORT request with no data stage; BUpgrade_Click uses it to return the device to
    ''' dfuIDLE from other states.
    ''' </summary>
    Private Function AbortToIdle(ByRef buffer As Byte()) As Boolean
        AbortToIdle = MyUsbDevice.ControlTransfer(New UsbSetupPacket(bmRequest(DFU_ABORT), DFU_ABORT, 0, DFU_Interface, 0), buffer, 0, transferred)
    End Function

    ''' <summary>
    ''' Sends a five-byte DNLOAD with wValue 0: command byte &amp;H21, then the address least
    ''' significant byte first, e.g. &amp;H12345678 goes out as 21 78 56 34 12. It overwrites the
    ''' first five bytes of buffer.
    ''' </summary>
    Private Function SetToAddress(ByVal address As UInt32, ByRef buffer As Byte()) As Boolean
        buffer(0) = &H21
        buffer(1) = (address >> 0) And &HFF
        buffer(2) = (address >> 8) And &HFF
        buffer(3) = (address >> 16) And &HFF
        buffer(4) = (address >> 24) And &HFF

        SetToAddress = MyUsbDevice.ControlTransfer(New UsbSetupPacket(bmRequest(DFU_DNLOAD), DFU_DNLOAD, 0, DFU_Interface, 0), buffer, 5, transferred)
    End Function

    ''' <summary>
    ''' Same layout as SetToAddress but with command byte &amp;H41; BUpgrade_Click sends one per two
    ''' pages and then expects dfuDNBUSY followed by dfuDNLOAD_IDLE.
    ''' </summary>
    Private Function EraseSector(ByVal address As UInt32, ByRef buffer As Byte()) As Boolean
        'Set the address 
        buffer(0) = &H41  'command is erasure of page 
        buffer(1) = (address >> 0) And &HFF
        buffer(2) = (address >> 8) And &HFF
        buffer(3) = (address >> 16) And &HFF
        buffer(4) = (address >> 24) And &HFF

        EraseSector = MyUsbDevice.ControlTransfer(New UsbSetupPacket(bmRequest(DFU_DNLOAD), DFU_DNLOAD, 0, DFU_Interface, 0), buffer, 5, transferred)
    End Function

    ''' <summary>
    ''' Zero-length CLRSTATUS request; BUpgrade_Click sends it when the reported state is dfuERROR.
    ''' </summary>
    Private Function ClearStatus(ByRef buffer As Byte()) As Boolean
        ClearStatus = MyUsbDevice.ControlTransfer(New UsbSetupPacket(bmRequest(DFU_CLRSTATUS), DFU_CLRSTATUS, 0, DFU_Interface, 0), buffer, 0, transferred)
    End Function

    ''' <summary>
    ''' A zero-length DNLOAD followed by a status read; it returns True only if both transfers
    ''' succeed, and the status read also applies the poll delay.
    ''' </summary>
    Private Function Manifest(ByRef buffer As Byte()) As Boolean
        Manifest = Download(buffer, 0, 0)
        If (Manifest) Then
            Manifest = GetStatus(buffer)
        End If
    End Function

    ''' <summary>
    ''' wBlocknum goes out as wValue, and wLength bytes are taken from the start of buffer.
    ''' </summary>
    Private Function Download(ByRef buffer As Byte(), ByVal wBlocknum As Integer, ByVal wLength As Integer) As Boolean
        Download = MyUsbDevice.ControlTransfer(New UsbSetupPacket(bmRequest(DFU_DNLOAD), DFU_DNLOAD, wBlocknum, DFU_Interface, 0), buffer, wLength, transferred)
    End Function

    ''' <summary>
    ''' Reads up to wLength bytes with the block number as wValue, then builds a string of two
    ''' uppercase hex digits per byte received, e.g. &amp;H0A and &amp;HFF give "0AFF"; the string
    ''' covers only the transferred count, not wLength.
    ''' </summary>
    Private Function Upload(ByRef buffer As Byte(), ByVal wBlocknum As Integer, ByVal wLength As Integer) As Boolean
        Dim uploaded As Boolean
        uploaded = MyUsbDevice.ControlTransfer(New UsbSetupPacket(bmRequest(DFU_UPLOAD), DFU_UPLOAD, wBlocknum, DFU_Interface, 0), buffer, wLength, transferred)

        Dim myStr As String = ""
        For i As Integer = 0 To transferred - 1
            myStr = myStr + buffer(i).ToString("X2")
        Next
    End Function

    ''' <summary>
    ''' Shared failure display for the erase and download paths; it only sets the status text and
    ''' repaints the strip, so the caller decides whether to stop.
    ''' </summary>
    Private Sub WriteError()
        myStatusi.Text = "Error"
        StatusStrip1.Refresh()
    End Sub

#End Region

End Class
