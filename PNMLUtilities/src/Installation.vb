''' <summary>
''' Finds files and folders near the running assembly and exposes fixed build facts. FullPathToFile
''' and FullPathToDirectory both go through fullPathTo, which walks up from the assembly's folder
''' testing a predicate and throws InstallationException when nothing matches.
''' FullPathToInstalledFile instead climbs only through build-output folders and returns an empty
''' string when it finds nothing.
''' </summary>
Public Class InstallationException
  Inherits Exception

  Public Sub New(ByVal msg As String)
    MyBase.New(msg)
  End Sub

End Class

Public Module Installation

  Function FullPathToFile(ByVal fileName As String) As String
    Return fullPathTo(fileName, AddressOf fileExists)
  End Function

  Function FullPathToDirectory(ByVal dirName As String) As String
    Return fullPathTo(dirName, AddressOf directoryExists)
  End Function

  Private Function existingFileRelativeTo(ByVal fileName As String, ByVal fullPath As String) As String
    ' Example: starting in App\bin\Release, a missing file is looked for in bin and then in App;
    ' App is not a build folder, so the search stops there and returns an empty string.
    Dim fullName As String = fullPath + "\" + fileName
    If IO.File.Exists(fullName) Then
      Return fullName
    Else
      Select Case IO.Path.GetFileName(fullPath)
        Case "Release", "Debug", "obj", "bin"
          ' The equality test stops the climb at a path that is its own parent.
          If fullPath = IO.Path.GetDirectoryName(fullPath) Then
            Return ""
          Else
            Return existingFileRelativeTo(fileName, IO.Path.GetDirectoryName(fullPath))
          End If
        Case Else
          Return ""
      End Select
    End If
  End Function

  Function FullPathToInstalledFile(ByVal fileName As String) As String
    Return existingFileRelativeTo(fileName, IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location))
  End Function

#Region "implementation constants"

  ReadOnly Property BuildTime() As Date
    Get
      Return #9/12/2010#
    End Get
  End Property

  ReadOnly Property IsBeta() As Boolean
    Get
      Return False
    End Get
  End Property

  ReadOnly Property Version() As String
    Get
      ' This parses as major 2, minor 0, build 21, so the result is "2.0", or "2.0b21" when IsBeta
      ' is True.
      Dim vs As New Version("2.0.21")
      If IsBeta Then
        Return vs.Major & "." & vs.Minor & "b" & vs.Build
      Else
        Return vs.Major & "." & vs.Minor
      End If
    End Get
  End Property

#End Region

#Region "private routines"

  Private Delegate Function StringPredicate(ByVal str As String) As Boolean

  Private Function fileExists(ByVal str As String) As Boolean
    Return IO.File.Exists(str)
  End Function

  Private Function directoryExists(ByVal str As String) As Boolean
    Return IO.Directory.Exists(str)
  End Function

  Private Function fullPathTo(ByVal fileName As String, ByVal crit As StringPredicate) As String
    Dim fullName As String
    Dim callingAssemblyName As String = System.Reflection.Assembly.GetCallingAssembly().Location
    Dim p As IO.DirectoryInfo = IO.Directory.GetParent(callingAssemblyName)
    While Not p Is Nothing
      ' At each level the immediate subfolders are tested before the level itself, then the search
      ' moves to the parent until the root has been tried.
      For Each dir As IO.DirectoryInfo In p.GetDirectories
        fullName = dir.FullName + "\" + fileName
        If crit(fullName) Then Return fullName
      Next
      fullName = p.FullName + "\" + fileName
      If crit(fullName) Then Return fullName
      p = IO.Directory.GetParent(p.FullName)
    End While
    Throw New InstallationException(fileName + " could not be found relative to the application's location")
  End Function

#End Region

End Module
