Option Strict On

Imports System.Runtime.InteropServices

''' <summary>
''' Fixed GUID keeps the COM identity of the class stable across builds.
''' </summary>
<Guid("d558dbf6-40bc-42ce-a3b9-94d265e8462c")> _
Public Class CIniFile
    '//Constructor requires the fully qualified file name of an INI file.
    '//File is not explicitly opened, you just pass file name.
    Public Sub New(ByVal strFullFilePath As String)
        m_strFullFilePath = strFullFilePath
    End Sub

    Private m_strFullFilePath As String

    Public ReadOnly Property FullFilePath() As String
        Get
            Return m_strFullFilePath
        End Get
    End Property

    '//Declare needed Windows APi Function

    Private Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" _
            (ByVal lpApplicationName As String, _
            ByVal lpKeyName As String, _
            ByVal lpDefault As String, _
            ByVal lpReturnedString As System.Text.StringBuilder, _
            ByVal nSize As Integer, _
            ByVal lpFileName As String) As Integer

    Private Declare Function GetPrivateProfileInt Lib "kernel32.dll" Alias "GetPrivateProfileIntA" _
            (ByVal lpApplicationName As String, _
            ByVal lpKeyName As String, _
            ByVal nDefault As Integer, _
            ByVal lpFileName As String) As Integer

    Private Declare Function GetPrivateProfileSection Lib "kernel32.DLL" Alias "GetPrivateProfileSectionA" _
            (ByVal lpAppName As String, _
            ByVal lpReturnedString() As Byte, _
            ByVal nSize As Integer, _
            ByVal lpFileName As String) As Integer

    Private Declare Function GetPrivateProfileSectionNames Lib "kernel32.DLL" Alias "GetPrivateProfileSectionNamesA" _
            (ByVal lpReturnedString() As Byte, _
            ByVal nSize As Integer, _
            ByVal lpFileName As String) As Integer

    Private Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" _
            (ByVal lpApplicationName As String, _
            ByVal lpKeyName As String, _
            ByVal lpString As String, _
            ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Integer parameters let 0 be passed as a null pointer; WritePrivateProfileString with
    ''' section, key and value all null flushes the cached copy of the file to disk.
    ''' </summary>
    Private Declare Function FlushPrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" _
            (ByVal lpApplicationName As Integer, _
            ByVal lpKeyName As Integer, _
            ByVal lpString As Integer, _
            ByVal lpFileName As String) As Integer

    Private Declare Function WritePrivateProfileSection Lib "KERNEL32.DLL" Alias "WritePrivateProfileSectionA" _
            (ByVal lpAppName As String, _
            ByVal data() As Byte, _
            ByVal lpFileName As String) As Boolean

    Public Function ReadString( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal [Default] As String) As String

        Dim retVal As Integer
        Dim strTemp As New System.Text.StringBuilder(256)
        retVal = GetPrivateProfileString(Section, Key, [Default], strTemp, strTemp.Capacity, m_strFullFilePath)
        ' The count excludes the terminating null; values over 255 characters are cut. A count of
        ' 0 (an empty value, or a missing key with an empty default) gives "".
        If retVal > 0 Then
            Return Left(strTemp.ToString, retVal)
        End If
        Return ""
    End Function

    Public Function ReadInteger( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal [Default] As Integer) As Integer

        ' Returns [Default] when the key is absent.
        ReadInteger = GetPrivateProfileInt(Section, Key, [Default], m_strFullFilePath)
    End Function

    Public Function ReadBoolean( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal [Default] As Boolean) As Boolean

        ' Any nonzero value reads as True.
        ReadBoolean = GetPrivateProfileInt(Section, Key, CInt([Default]), m_strFullFilePath) <> 0
    End Function

    Public Function ReadSection(ByVal strSection As String) As System.Collections.Specialized.StringCollection
        Dim lngNumberOfChars As Integer

        '//read section returns profile string in form: key=value<null>key=value<null><null>
        '//We have to allocate memory first for this string
        Dim bytReturnedString(1024 * 32) As Byte 'allocate 32k of Memory
        Dim i As Integer
        lngNumberOfChars = GetPrivateProfileSection _
         (strSection, bytReturnedString, _
         bytReturnedString.GetUpperBound(0), _
         m_strFullFilePath)
        ReadSection = New System.Collections.Specialized.StringCollection

        Dim sb As System.Text.StringBuilder

        If lngNumberOfChars > 0 Then
            sb = New System.Text.StringBuilder
            For i = 0 To lngNumberOfChars - 1
                ' Each ANSI byte becomes the character with the same code, 0 to 255, not a
                ' character of the system code page.
                If bytReturnedString(i) <> 0 Then
                    '//Not at term-null, build a string
                    sb.Append _
                     (ChrW(bytReturnedString(i)))
                Else
                    '//Found a term-null.
                    If sb.Length > 0 Then
                        ReadSection.Add(sb.ToString)
                        sb = New System.Text.StringBuilder
                    End If
                End If
            Next
        End If

    End Function

    Public Function ReadSectionNames() As System.Collections.Specialized.StringCollection
        Dim lngNumberOfChars As Integer
        '//read section returns profile string in form: sectionname<null>sectionname<null><null>
        '//We have to allocate memory first for this string
        Dim bytReturnedString(1024 * 32) As Byte ' allocate 32K of Memory
        Dim i As Integer

        lngNumberOfChars = _
         GetPrivateProfileSectionNames(bytReturnedString, _
         bytReturnedString.GetUpperBound(0), _
         m_strFullFilePath)
        Dim sb As System.Text.StringBuilder
        ReadSectionNames = New System.Collections.Specialized.StringCollection

        If lngNumberOfChars > 0 Then
            sb = New System.Text.StringBuilder
            For i = 0 To lngNumberOfChars - 1
                If bytReturnedString(i) <> 0 Then
                    '//Not at term-null, build a string
                    sb.Append _
                     (ChrW(bytReturnedString(i)))
                Else
                    '//Found a term-null.
                    If sb.Length > 0 Then
                        '//end of section
                        ReadSectionNames.Add(sb.ToString)
                        sb = New System.Text.StringBuilder
                    End If
                End If
            Next
        End If
    End Function

    Public Sub WriteString( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal Value As String)

        WritePrivateProfileString(Section, Key, Value, m_strFullFilePath)
        Flush()
    End Sub

    Public Sub WriteInteger( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal Value As Integer)

        WriteString(Section, Key, CStr(Value))
        Flush()
    End Sub

    Public Sub WriteBoolean( _
            ByVal Section As String, _
            ByVal Key As String, _
            ByVal Value As Boolean)

        ' CInt gives -1 for True and 0 for False, so those are the texts stored.
        WriteString(Section, Key, CStr(CInt(Value)))
        Flush()
    End Sub

    Private Sub Flush()

        FlushPrivateProfileString(0, 0, 0, m_strFullFilePath)
    End Sub

    Public Function WriteSection( _
        ByVal strSection As String, _
        ByVal items As System.Collections.Specialized.StringCollection) As Boolean
        ' Holds 32769 bytes; items whose lengths plus one null each plus the final null exceed
        ' that make GetBytes or the indexing throw.
        Dim data(1024 * 32) As Byte 'allocate 32K of Memory
        Dim pos As Integer = 0
        '//enumerate items and copy to buffer
        Dim s As String
        Dim e As System.Collections.Specialized.StringEnumerator
        e = items.GetEnumerator
        Do While e.MoveNext
            s = e.Current
            System.Text.Encoding.ASCII.GetBytes(s, 0, s.Length, data, pos)
            ' ASCII writes one byte per character, so advancing by s.Length matches the bytes
            ' written; non-ASCII characters become "?".
            pos = pos + s.Length
            '//put a null at end of line
            data(pos) = 0
            '//keep going
            pos = pos + 1
        Loop

        '//Finally, terminate buffer with null
        data(pos) = 0

        '//write it!
        WriteSection = WritePrivateProfileSection( _
            strSection, _
            data, _
            m_strFullFilePath)
    End Function

    ''' <summary>
    ''' The split uses the first equal sign, so "a=b=c" gives key "a" and value "b=c". A line with
    ''' no equal sign gives an empty key and the untrimmed line as value.
    ''' </summary>
    Public Sub ParseKeyAndValue(ByRef strFullLine As String, ByRef strKey As String, ByRef strValue As String)
        'intended to be passed a string in form: key = value
        'returns individual key and values
        'Key cannot start with equal sign
        'leading and trailing spaces are IGNORED

        '//now find first equal sign in the line
        'use InStr function.
        Dim intEqualPos As Integer
        intEqualPos = InStr(strFullLine, "=", CompareMethod.Binary)
        If intEqualPos > 0 Then
            '//equal sign found
            'the loop stops at once on that first equal sign
            Do
                If Mid(strFullLine, intEqualPos, 1) = "=" Then
                    Exit Do
                End If
                intEqualPos = intEqualPos - 1
            Loop Until intEqualPos < 2
            'if an equal sign found save key and value
            If intEqualPos > 1 Then
                strKey = Trim(Left(strFullLine, intEqualPos - 1))
                ' Mid past the end returns "", so "a=" gives value "".
                strValue = Trim(Mid(strFullLine, intEqualPos + 1))
            Else
                'equal sign was first character
                'since cannot make a key with a leading equal
                'return an empty key and value
                strKey = ""
                strValue = ""
            End If
        Else
            'no equal sign found
            strKey = ""
            strValue = strFullLine
        End If
    End Sub


End Class
