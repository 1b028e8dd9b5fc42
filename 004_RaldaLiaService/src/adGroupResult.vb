Imports System.DirectoryServices

''' <summary>
''' Pairs an error text with a directory searcher to return together.
''' </summary>
Public Class adGroupResult
  Public [Error] As String
  Public ds As DirectorySearcher
End Class
