Imports System.Windows, System.Windows.Media, System.Windows.Data
