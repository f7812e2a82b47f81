' Declares the Splash class with no members of its own in this code.
Imports System.Windows
Imports System.Windows.Controls

Class Splash

End Class
