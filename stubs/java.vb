' Stand-in for the java.io, java.util and javax.validation types that a Java bridge hands to .NET,
' with only the members that the program and the Konik stand-in call.

Namespace java.io

  Public Class InputStream
    Friend ReadOnly Data As Byte()

    Friend Sub New(ByVal data As Byte())
      Me.Data = data
    End Sub

    ''' <summary>The bytes were read whole when the stream was made, so no handle is left to release.</summary>
    Public Sub close()
    End Sub
  End Class

  Public Class FileInputStream
    Inherits InputStream

    Public Sub New(ByVal path As String)
      MyBase.New(File.ReadAllBytes(path))
    End Sub
  End Class

  Public MustInherit Class OutputStream
    Friend MustOverride Sub write(ByVal bytes As Byte())

    ''' <summary>Each write opens and closes the file itself, so no handle is left to release.</summary>
    Public Sub close()
    End Sub
  End Class

  ''' <summary>
  ''' Creates or truncates the file; each write reaches the disk before it returns, as Java's
  ''' unbuffered FileOutputStream does.
  ''' </summary>
  Public Class FileOutputStream
    Inherits OutputStream
    Private ReadOnly path As String

    Public Sub New(ByVal path As String)
      Me.path = path
      File.WriteAllBytes(path, New Byte() {})
    End Sub

    Friend Overrides Sub write(ByVal bytes As Byte())
      Using stream As New FileStream(path, FileMode.Append, FileAccess.Write)
        stream.Write(bytes, 0, bytes.Length)
      End Using
    End Sub
  End Class

End Namespace

Namespace java.util

  Public Class [Set]
    Friend ReadOnly Items As New List(Of Object)

    Public Function size() As Integer
      Return Items.Count
    End Function

    Public Function toArray() As Object()
      Return Items.ToArray()
    End Function
  End Class

End Namespace

Namespace javax.validation

  Public Class ConstraintViolation
    Private ReadOnly propertyPath As String
    Private ReadOnly message As String

    Friend Sub New(ByVal propertyPath As String, ByVal message As String)
      Me.propertyPath = propertyPath
      Me.message = message
    End Sub

    Public Function getPropertyPath() As Object
      Return propertyPath
    End Function

    Public Function getMessage() As String
      Return message
    End Function
  End Class

End Namespace
