Imports System.Windows, System.Windows.Media
