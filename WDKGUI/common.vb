''' <summary>
''' Holds a shared registration flag, shown by Button, and a notice text.
''' </summary>
Module common
    Public IsRegistered As Boolean

    Public _reg As String = "Powered by telnoVia WDK:GUI. (Not Licensed)"
End Module
