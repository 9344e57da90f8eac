Public Module Defines

    Public Const Remote_Serial_Port As String = "com4"  ' the serial port used for IRremote processing
    ''' <summary>
    ''' Relative path, resolved against the process's current directory.
    ''' </summary>
    Public Const RemoteIniFile As String = "..\..\..\ClassLibrary\remotes.ini"  ' the ini file used to get code-keypress associations
    Public Const TCP_IRremote_Port As Integer = 8765   ' the port used by tcp server to host IRremote services

    ''' <summary>
    ''' Windows Forms SendKeys syntax: ^ is Ctrl, + Shift, % Alt, ~ Enter, and braces name special
    ''' keys.
    ''' </summary>
    Public Structure Shortcut
        Private Index As Integer 'This is needed as an empty struct is not allowed

        Public Const Menu = "%d"
        Public Const Left = "{LEFT}"
        Public Const Right = "{RIGHT}"
        Public Const Up = "{UP}"
        Public Const Down = "{DOWN}"
        Public Const Escape = "{ESCAPE}"
        Public Const Enter = "~"
        Public Const tabForward = "{TAB}"
        Public Const tabBack = "+{TAB}"

        Public Const Previous = "^b"
        Public Const [Next] = "^f"
        ''' <summary>
        ''' Play and Pause send the same keystroke.
        ''' </summary>
        Public Const Play = "^p"
        Public Const Pause = "^p"
        Public Const [Stop] = "^s"
        Public Const Reverse = "^(+b)"
        Public Const FastFwd = "^(+f)"

        Public Const ctrl As String = "^"
        Public Const shift As String = "+"
        Public Const alt As String = "%"
        Public Const PgUp = "{PGUP}"
        Public Const PgDown = "{PGDN}"
        Public Const BackSPc = "{BS}"
        Public Const Delete = "{DEL}"
        Public Const AltF4 = "%{F4}"
    End Structure
End Module
