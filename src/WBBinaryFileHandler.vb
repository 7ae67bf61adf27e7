Option Explicit On 

Imports System.IO
Imports System.Math
Imports JalraRix.TJPubLib.Security

''' <summary>
''' Contract for storing and loading one expiration date; the tests use it through this interface,
''' which also reaches ReadExpDate even though the implementing method is Friend.
''' </summary>
Public Interface IWallBracerBinaryFile
    Sub WriteExpDateBinaryFile(ByVal ExpirationDate As Date)
    Function ReadExpDate() As Date
End Interface

''' <summary>
''' Keeps the expiration date in one file as an encrypted, length-prefixed string. The key and IV
''' strings are rebuilt from Skeleton and IBox on every read and write, so both directions must use
''' the same classes to round-trip.
''' </summary>
Public Class WBBinaryFileHandler
    Implements IWallBracerBinaryFile

    ''' <summary>
    ''' Prefers Environment.SystemDirectory and falls back to the common application data folder
    ''' only when that is empty. The writer and the reader both call this each time, so they agree
    ''' on the folder.
    ''' </summary>
    Friend Function GetDataDirectoryName() As String
        If System.Environment.SystemDirectory = "" Then Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
        Return System.Environment.SystemDirectory
    End Function

    ''' <summary>
    ''' Fixed name joined to GetDataDirectoryName by Path.Combine; the tests build the same path
    ''' from these two Friend functions to delete or corrupt the file.
    ''' </summary>
    Friend Function GetDataFileName() As String
        Return "WBExpDate.dat"
    End Function

    ''' <summary>
    ''' Encrypts the date's short-date text (current culture) with the embedded key and IV. It
    ''' writes the result with BinaryWriter.Write(String), which stores a length prefix before the
    ''' text so ReadExpDate can read it back with ReadString.
    ''' </summary>
    Public Sub WriteExpDateBinaryFile(ByVal ExpirationDate As Date) Implements IWallBracerBinaryFile.WriteExpDateBinaryFile
        ' Creates the folder only if it is missing; CreateDirectory also builds any missing parent
        ' folders.
        If Not Directory.Exists(GetDataDirectoryName()) Then Directory.CreateDirectory(GetDataDirectoryName())

        ' FileMode.Create replaces any previous file, so only the latest date is kept. An open
        ' failure here is outside the Try below and reaches the caller.
        Dim output As New _
            BinaryWriter(File.Open(Path.Combine(GetDataDirectoryName(), GetDataFileName()), _
            FileMode.Create))

        ' A fresh Skeleton is needed for each key read because ProductDescription appends to the
        ' instance's field on every call.
        Dim key As New Skeleton
        Dim skeletonKey As String
        skeletonKey = key.ProductDescription

        ' The IV comes from a new IBox for the same reason as the key; ReadExpDate must build the
        ' same pair.
        Dim iv As New IBox
        Dim ibox As String
        ibox = iv.ProductDescription

        Dim encryptedDate As String = _
            TJCryptography.EncryptString(ExpirationDate.ToShortDateString, skeletonKey, ibox)

        ' Any encryption or write error is swallowed, which can leave an empty or partial file
        ' behind; Finally still closes the writer and its stream.
        Try
            output.Write(TJCryptography.EncryptString(ExpirationDate.ToShortDateString, skeletonKey, ibox))
        Catch
        Finally
            output.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Returns 1970-01-01 when the folder or file is missing, and the decrypted date when every
    ''' step succeeds. When opening, decryption or parsing throws, it returns the default Date
    ''' (0001-01-01), because expDate is then never assigned.
    ''' </summary>
    Friend Function ReadExpDate() As Date Implements IWallBracerBinaryFile.ReadExpDate
        Dim expDate As Date
        ' Or, not OrElse, so both existence checks always run; the result is the same either way
        ' because a missing folder also means a missing file.
        If Not Directory.Exists(GetDataDirectoryName()) = True Or _
          Not File.Exists(Path.Combine(GetDataDirectoryName(), GetDataFileName())) _
          Then
            ' Sentinel for "no stored date"; callers can tell it apart from the 0001-01-01 value
            ' returned for an unreadable file.
            Dim epochDateMinValue As New Date(1970, 1, 1)
            Return epochDateMinValue
        Else
            Dim key As New Skeleton
            Dim skeletonKey As String
            skeletonKey = key.ProductDescription

            Dim iv As New IBox
            Dim ibox As String
            ibox = iv.ProductDescription

            Dim encryptedDate As String

            ' Failures from opening, reading, decrypting or parsing are swallowed here; the key
            ' and IV construction above is outside the Try.
            Try
                Dim fileStream As New _
                    FileStream(Path.Combine(GetDataDirectoryName(), GetDataFileName()), FileMode.Open, FileAccess.Read)
                Dim input As New BinaryReader(fileStream)
                ' ReadString relies on the length prefix that BinaryWriter.Write(String) stores;
                ' bytes written any other way are read with their first bytes taken as that
                ' length.
                encryptedDate = TJCryptography.DecryptString(input.ReadString(), skeletonKey, ibox)
                ' CDate parses with the current culture, matching ToShortDateString on the write
                ' side. A date written under one culture and read under another with a different
                ' day/month order can parse to a different date or throw.
                expDate = CDate(encryptedDate)
                input.Close()
            Catch
            End Try

            Return expDate
        End If
    End Function

End Class

''' <summary>
''' Builds the key string by appending one character per private step in a fixed sequence; the order
''' of calls in ProductDescription is the order of the characters.
''' </summary>
Friend Class Skeleton
    ''' <summary>
    ''' Accumulates across calls and is never reset, so reading ProductDescription twice on one
    ''' instance returns the sequence repeated; callers create a new instance per read.
    ''' </summary>
    Private str As String

    ''' <summary>
    ''' Reordering, adding or removing any call changes the key, after which files written earlier
    ''' can no longer be read back and ReadExpDate returns the default Date.
    ''' </summary>
    Public ReadOnly Property ProductDescription() As String
        Get
            readAValue()
            readBValue()
            readCValue()
            readDValue()
            readEValue()
            readFValue()
            readGValue()
            readHValue()
            readIValue()
            readJValue()
            readKValue()
            readLValue()
            readMValue()
            readNValue()
            readOValue()
            readPValue()
            readQValue()
            readRValue()
            readSValue()
            readTValue()
            readUValue()
            readVValue()
            readWValue()
            readXValue()
            readYValue()
            readZValue()
            readAAValue()
            readBBValue()
            readCCValue()
            readDDValue()
            readEEValue()
            readFFValue()
            Return str
        End Get
    End Property


    ''' <summary>
    ''' Each read step has the same shape: a one-byte array is decoded as UTF-8 and appended to str.
    ''' The property ignores the returned string.
    ''' </summary>
    Private Function readAValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(66)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readBValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(53)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readCValue() As String
        Dim bytes(0) As Byte
        ' Computed bytes use Math functions scaled by E. CInt rounds to the nearest integer
        ' (banker's rounding on .5), and CByte throws OverflowException if the sum falls outside
        ' 0–255.
        bytes(0) = CByte(CInt(Acos(1 / 9) * E) + 85)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readDValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H69
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readEValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(95 + CInt(Atan(15) * E) + 22)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readFValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H51
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readGValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(CInt(Acos(1 / 21) * E) + 106)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readHValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H50
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readIValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H77
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readJValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(95 + CInt(Atan(30) * E) + 4)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readKValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(95 + CInt(Atan(33) * E) - 43)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readLValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H47
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readMValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(CInt(Acos(1 / 39) * E) + 94)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readNValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H64
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readOValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H73
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readPValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H64
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readQValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(CInt(Acos(1 / 6) * E) + 81)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readRValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H39
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readSValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(95 + CInt(Atan(12) * E) - 1)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readTValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H4F
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readUValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H74
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readVValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(95 + CInt(Atan(21) * E) + 23)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readWValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H57
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readXValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(CInt(Acos(1 / 27) * E) + 96)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readYValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H66
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readZValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H49
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readAAValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(95 + CInt(Atan(36) * E) - 23)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readBBValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H2B
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readCCValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(CInt(Acos(1 / 42) * E) + 66)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readDDValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H77
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readEEValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(CInt(Acos(1 / 3) * E) + 73)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readFFValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(95 + CInt(Atan(6) * E) + 2)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function

End Class

''' <summary>
''' Builds the IV string the same way Skeleton builds the key, with its own fixed sequence of twelve
''' one-character steps.
''' </summary>
Friend Class IBox
    Private str As String

    ''' <summary>
    ''' Like Skeleton.ProductDescription, this appends to the instance field, so each IV read needs
    ''' a fresh IBox, as both handler methods create.
    ''' </summary>
    Public ReadOnly Property ProductDescription() As String
        Get
            readAValue()
            readBValue()
            readCValue()
            readDValue()
            readEValue()
            readFValue()
            readGValue()
            readHValue()
            readIValue()
            readJValue()
            readKValue()
            readLValue()
            Return str
        End Get
    End Property

    Private Function readAValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H30
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readBValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(95 + CInt(Atan(6) * E) - 31)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readCValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H6C
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readDValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H35
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readEValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(CInt(Acos(1 / 15) * E) + 105)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readFValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(95 + CInt(Atan(18) * E) + 13)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readGValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H65
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readHValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H2B
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readIValue() As String
        Dim bytes(0) As Byte
        bytes(0) = CByte(CInt(Acos(1 / 27) * E) + 107)
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readJValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H62
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readKValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H59
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function
    Private Function readLValue() As String
        Dim bytes(0) As Byte
        bytes(0) = &H3D
        str = str & System.Text.Encoding.UTF8.GetString(bytes)
        Return str
    End Function

End Class
