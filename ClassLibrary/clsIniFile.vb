' Reads and writes INI settings through the Windows profile calls wrapped by API, all as shared
' methods. Passing Nothing as the file name switches the string, integer and boolean accessors to
' the system profile calls that take no file. Integers and booleans are stored as decimal text,
' and every write goes through WriteString, which flushes afterwards. getSection turns a whole
' section into a key/value dictionary, getSectionValues builds on it, and getAllSectionNames
' parses its null-separated buffer the same way.
Imports System.Text
Imports System
Public Class clsIniFile
    Public Shared Function _
    GetString(ByVal Filename As String, ByVal Section As String, _
    ByVal Key As String, ByVal [Default] As String) As String

        Dim RetVal As Integer
        If Filename IsNot Nothing Then
            ' The buffer holds 256 characters, so a longer value comes back cut short; RetVal is
            ' the count of characters copied, which Left uses to drop anything past it.
            Dim buffer As New StringBuilder(256)
             RetVal = API.GetPrivateProfileString(Section, Key, [Default], _
            buffer, buffer.Capacity, Filename)
            ' A missing key still yields the default, since the call copies it into the buffer;
            ' only an empty result, including an empty default, falls through to String.Empty.
            If RetVal > 0 Then
                Return Left(buffer.ToString(), RetVal)
            Else
                Return String.Empty
            End If
        Else
            Dim buffer As New StringBuilder(256)
             RetVal = API.GetProfileString(Section, Key, [Default], _
            buffer, buffer.Capacity)
            If RetVal > 0 Then
                Return Left(buffer.ToString(), RetVal)
            Else
                Return String.Empty
            End If
        End If

    End Function
    Public Shared Function _
    GetInteger(ByVal Filename As String, ByVal Section As String, _
    ByVal Key As String, ByVal [Default] As Integer) As Integer
        If Filename IsNot Nothing Then
            Return API.GetPrivateProfileInt(Section, Key, [Default], _
            Filename)
        Else
            Return API.GetProfileInt(Section, Key, [Default])
        End If
    End Function
    Public Shared Function _
    GetBoolean(ByVal Filename As String, ByVal Section As String, _
    ByVal Key As String, ByVal [Default] As Boolean) As Boolean
        If Filename IsNot Nothing Then
            ' CInt(True) is -1 in Visual Basic and CBool maps any nonzero integer to True, so a
            ' stored 1 or -1 both read as True and 0 reads as False.
            Return CBool( _
            API.GetPrivateProfileInt(Section, Key, CInt([Default]), _
            Filename))
        Else
            Return CBool( _
            API.GetProfileInt(Section, Key, CInt([Default])))
        End If

    End Function
    Public Shared Sub _
    WriteString(ByVal Filename As String, ByVal Section As String, _
    ByVal Key As String, ByVal Value As String)
        If Filename IsNot Nothing Then
            API.WritePrivateProfileString( _
            Section, Key, Value, Filename)
        Else
            API.WriteProfileString( _
            Section, Key, Value)
        End If
        ' WriteInteger and WriteBoolean also end here, so every single key update is followed by a
        ' flush with the same file name.
        Flush(Filename)
    End Sub
    Public Shared Sub _
    WriteInteger(ByVal Filename As String, ByVal Section As String, _
    ByVal Key As String, ByVal Value As Integer)
        WriteString(Filename, Section, Key, CStr(Value))
    End Sub
    Public Shared Sub _
   WriteBoolean(ByVal Filename As String, ByVal Section As String, _
   ByVal Key As String, ByVal Value As Boolean)
        ' True is written as "-1" and False as "0", which GetBoolean reads back through the
        ' integer call.
        WriteString(Filename, Section, Key, CStr(CInt(Value)))
    End Sub
    Private Shared Sub _
    Flush(ByVal Filename As String)
        ' Passes zero for section, key and value, so only the file name is given.
        API.FlushPrivateProfileString(0&, 0&, 0&, Filename)
    End Sub
    Public Shared Function getSection(ByVal Filename As String, ByVal section As String) As Dictionary(Of String, String)
        ' A 5000-character buffer caps how much of a section is returned; a return of 0 means
        ' nothing was copied, so a missing section and an empty one both raise the exception.
        Dim SectionList As String = Space(5000)
        If (API.GetPrivateProfileSection(section, SectionList, SectionList.Length, Filename) = 0) Then
            Throw (New Exception("Invalid INI file."))
        End If
        ' The section arrives as "key=value" lines separated by null characters; Trim drops the
        ' space padding left after the data, and removing empty entries discards the final
        ' terminators.
        Dim parts As String() = SectionList.Trim().Split(New String() {vbNullChar}, StringSplitOptions.RemoveEmptyEntries)
        Dim key As String = ""
        Dim value As String = ""

        Dim dic As New Dictionary(Of String, String)
        For Each part As String In parts
            ' Dictionary.Add throws if a key appears twice in the section; lines Parse rejects are
            ' skipped.
            If Parse(part, key, value) Then dic.Add(key, value)
        Next
        Return dic
    End Function
    Public Shared Function getSectionValues(ByVal Filename As String, ByVal section As String) As String()
        Dim dic As Dictionary(Of String, String) = getSection(Filename, section)
        ' With an empty dictionary the upper bound is -1, giving a zero-length array rather than
        ' an error; values come in the dictionary's enumeration order.
        Dim vals(dic.Count - 1) As String
        dic.Values.CopyTo(vals, 0)
        Return vals
    End Function
    Public Shared Function getAllSectionNames(ByVal Filename As String) As String()
        Dim names As String = Space(5000)
        If (API.GetPrivateProfileSectionNames(names, names.Length, Filename) = 0) Then
            Throw (New Exception("Invalid INI file."))
        End If

        Dim namesArray As String() = names.Trim().Split(New String() {vbNullChar}, StringSplitOptions.RemoveEmptyEntries)
        Return namesArray
    End Function
    ''' <summary>
    ''' Key and value are trimmed; the value is all after the first "=". An empty value, or a line
    ''' without "=", returns False, so getSection leaves that entry out.
    ''' </summary>
    Private Shared Function Parse(ByVal instring As String, ByRef key As String, ByRef Value As String) As Boolean
        Dim parts As String() = instring.Split(New Char() {"="c}, 2)
        key = parts(0).Trim()
        Value = If(parts.Length > 1, parts(1).Trim(), "")
        If (Value = "") Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
