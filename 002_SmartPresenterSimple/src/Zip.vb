' Writes a stream, an application resource or a file into a ZIP package through
' System.IO.Packaging. Each one becomes a single part named from a relative path. A part with the
' same name is removed first, and the bytes are copied in chunks of up to BUFFER_SIZE by
' CopyStream.
Imports System.IO
Imports System.IO.Packaging
Imports System.Windows


Public Class Zip

    ''' <summary>
    ''' Upper limit on the copy buffer, in bytes.
    ''' </summary>
    Const BUFFER_SIZE As Long = 4096

    Public Shared Sub AddStreamToZip(zipFilename As String, _
                                    stream As Stream, name As String)

        ' FileMode.Create truncates any existing archive, so this archive ends up holding only
        ' this part. The other two methods use OpenOrCreate and add to an existing archive.
        Using zip As Package = ZipPackage.Open(zipFilename, FileMode.Create)

            ' CreatePartUri turns the relative path into an absolute part URI, so a name of
            ' "a.txt" becomes the part "/a.txt".
            Dim partUri As String = ".\" & name

            Dim zipUri = PackUriHelper.CreatePartUri( _
             New Uri(partUri, UriKind.Relative))

            ' CreatePart throws if the part already exists, so any earlier part with this name is
            ' deleted first.
            If zip.PartExists(zipUri) Then zip.DeletePart(zipUri)


            Dim part As PackagePart = zip.CreatePart(zipUri, _
                  "", CompressionOption.Normal)

            ' This Using disposes the caller's stream once the copy is done.
            Using fileStream As Stream = stream
                Using dest As Stream = part.GetStream()
                    CopyStream(fileStream, dest)
                End Using
            End Using
            zip.Close()
        End Using
    End Sub

    Public Shared Sub AddResourceToZip(zipFilename As String, _
                                    resource As Uri, name As String)

        Using zip As Package = ZipPackage.Open( _
                                zipFilename, FileMode.OpenOrCreate)

            Dim partUri As String = ".\" & name

            Dim zipUri = PackUriHelper.CreatePartUri( _
             New Uri(partUri, UriKind.Relative))

            If zip.PartExists(zipUri) Then zip.DeletePart(zipUri)


            Dim part As PackagePart = zip.CreatePart(zipUri, _
                  "", CompressionOption.Normal)

            Using fileStream As Stream = Application.GetResourceStream(resource).Stream
                Using dest As Stream = part.GetStream()
                    CopyStream(fileStream, dest)
                End Using
            End Using
        End Using
    End Sub

    Public Shared Sub AddFileToZip(zipFilename As String, _
                                    filePath As String, fileToAdd As String)

        Using zip As Package = ZipPackage.Open( _
                                zipFilename, FileMode.OpenOrCreate)

            Dim partUri As String = ".\" & fileToAdd

            Dim zipUri = PackUriHelper.CreatePartUri( _
             New Uri(partUri, UriKind.Relative))

            If zip.PartExists(zipUri) Then zip.DeletePart(zipUri)


            Dim part As PackagePart = zip.CreatePart(zipUri, _
                  "", CompressionOption.Normal)

            Using fileStream As FileStream = New FileStream( _
                   filePath, FileMode.Open, FileAccess.Read)
                Using dest As Stream = part.GetStream()
                    CopyStream(fileStream, dest)
                End Using
            End Using
        End Using
    End Sub

    Public Shared Sub CopyStream(inputStream As Stream, _
                                                outputStream As Stream)

        ' The buffer is the smaller of the stream length and 4096. A 100-byte input gets a
        ' 100-byte buffer, while a 10000-byte input reads 4096, 4096, then 1808 bytes. A
        ' zero-length input gives an empty buffer, and the loop ends at once. Length must be
        ' supported by the input stream.
        Dim size As Long = If(CType(inputStream.Length, Long) < BUFFER_SIZE, _
                          inputStream.Length, BUFFER_SIZE)

        Dim buffer = New Byte(size - 1) {}
        Dim read As Integer = 0
        Dim totalBytes As Long = 0

        ' Reads until Read returns 0. InlineAssignHelper stores the count in read and also returns
        ' it for the test.
        While InlineAssignHelper(read, inputStream.Read(buffer, 0, buffer.Length)) <> 0
            outputStream.Write(buffer, 0, read)
            totalBytes += size
        End While

    End Sub

    ''' <summary>
    ''' Assigns value to target and returns it, so an assignment can be used inside an expression.
    ''' </summary>
    Public Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

End Class
