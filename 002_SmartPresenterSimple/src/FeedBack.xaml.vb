' Code-behind for the feedback window; it adds no members or behaviour.
Imports System.Windows.Media.Animation
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Effects
Imports System.Security.Cryptography


Public Class FeedBack

End Class
