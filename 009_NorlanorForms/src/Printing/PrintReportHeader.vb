Imports Norlanor.Forms.Printing
Imports System.Xml
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Drawing

Namespace Printing
''' <summary>
''' Carries a print report as a string of drawing commands plus a collection of image file
''' references. It moves the report over a stream and can render it to a bitmap. SerializeAndZip
''' first measures the whole header section, then writes a flag byte and that length uncompressed,
''' then the header fields, and finally the raw bytes of each image in collection order, optionally
''' through gzip. DoDeserialize, reached through Deserialize or DeserializeWithFiles, reads the same
''' layout back in the same order, keeping each image either in memory or as a file in a given
''' directory. ToBitmap walks the commands as XML elements: a report element must create the canvas
''' before line, text, image or font elements act on it. The _font, _pen and _brush fields are
''' shared by ToBitmap and its drawing helpers, and exist only while ToBitmap runs.
''' </summary>
Public Class PrintReportHeader
    ''' <summary>
    ''' Every number on the wire is written with this format as a 20-digit zero-padded decimal, for
    ''' example 160 becomes "00000000000000000160". Its Length of 20 is also the fixed field width
    ''' used when reading the numbers back.
    ''' </summary>
    Const cLenFormat = "00000000000000000000"
    ''' <summary>
    ''' Chunk size for writing the command bytes, copying image files and reading blocks back from
    ''' the stream.
    ''' </summary>
    Const cDefaultBufferSize = 4096

    ''' <summary>
    ''' SerializeAndZip writes none of ConfirmSuccessWithUser, Watermark, ReportTemplateName,
    ''' ReportTemplateVersion or GenerationDateTime, so a deserialized header has these at their
    ''' default values.
    ''' </summary>
    Public Property ConfirmSuccessWithUser() As Boolean
        Get
            Return m_confirmSuccessWithUser
        End Get
        Set(ByVal Value As Boolean)
            m_confirmSuccessWithUser = Value
        End Set
    End Property
    Dim m_confirmSuccessWithUser As Boolean

    Public Property Watermark() As String
        Get
            Return m_watermark
        End Get
        Set(ByVal Value As String)
            m_watermark = Value
        End Set
    End Property
    Dim m_watermark As String

    Public Property ReportTemplateName() As String
        Get
            Return _reportTemplateName
        End Get
        Set(ByVal Value As String)
            _reportTemplateName = Value
        End Set
    End Property
    Dim _reportTemplateName As String

    ''' <summary>
    ''' Character count of _printCommands, written to the stream and read back, but not used to
    ''' decode anything.
    ''' </summary>
    Private _cmdPreEncodeLen As Integer
    ''' <summary>
    ''' UTF-8 byte count of _printCommands; DoDeserialize uses it as the number of bytes to decode
    ''' into the command string.
    ''' </summary>
    Private _cmdPreZipLen As Integer

    Public Property ReportTemplateVersion() As String
        Get
            Return _reportTemplateVersion
        End Get
        Set(ByVal Value As String)
            _reportTemplateVersion = Value
        End Set
    End Property
    Dim _reportTemplateVersion As String

    Public Property GenerationDateTime() As DateTime
        Get
            Return _generationDateTime
        End Get
        Set(ByVal Value As DateTime)
            _generationDateTime = Value
        End Set
    End Property
    Dim _generationDateTime As DateTime

    ''' <summary>
    ''' An XML fragment of report, dl, dt, di and f elements that ToBitmap interprets; it is sent on
    ''' the wire as UTF-8.
    ''' </summary>
    Public Property PrintCommands() As String
        Get
            Return _printCommands
        End Get
        Set(ByVal Value As String)
            _printCommands = Value
        End Set
    End Property
    Dim _printCommands As String

    ''' <summary>
    ''' Only the getter is exposed, so callers fill the collection in place; its order sets the
    ''' order of names and image bodies on the wire.
    ''' </summary>
    Public ReadOnly Property ImageFileRefCollection() As PrintReportImageFileRefCollection
        Get
            Return _imageFileRefCollection
        End Get
    End Property
    Dim _imageFileRefCollection As New PrintReportImageFileRefCollection
    ''' <summary>
    ''' Chooses between a gzip body and a plain body in SerializeAndZip; the choice is signalled to
    ''' the reader by the leading flag byte.
    ''' </summary>
    Shared s_bUseCompression As Boolean
    Shared s_bCompressionInited As Boolean

    Public Sub New()

    End Sub

    ' Serializes the current message object into the supplied stream object.
    Public Shared Sub SerializeAndZip(ByVal serializationStream As Stream, ByVal subject As PrintReportHeader)
        ' Or evaluates both checks, which is harmless here because each is a plain null test.
        If serializationStream Is Nothing Or subject Is Nothing Then
            Throw New ArgumentException("Serialize requires both a valid stream and a valid PrintReportHeader")
        End If
        Dim encoder As Encoding = Encoding.UTF8

        ' Begin at the start of the stream
        Dim pos As Integer = 0

        Dim fileNames As New ArrayList
        Dim fileNameLens As New ArrayList
        Dim filePreZipLens As New ArrayList
        Dim fileNameAndPath As Byte()
        Dim fileNameAndPathLen As Byte()
        Dim filePreZipLen As Byte()

        ' Length is counted in characters, so a command holding "é" gives 1 here but 2 for the
        ' UTF-8 byte count below.
        subject._cmdPreEncodeLen = subject._printCommands.Length
        Dim printCommandBytes As Byte() = encoder.GetBytes(subject._printCommands)

        ' pos accumulates the size of everything between the uncompressed length field and the
        ' first image body. For a 9-byte command and one image named "a.bmp", it sums to 9 + 20 +
        ' 20 + 20 + 5 + 20 + 20 = 114.
        pos += printCommandBytes.Length
        subject._cmdPreZipLen = printCommandBytes.Length
        ' Each formatted number is exactly 20 ASCII digits, so each adds 20 bytes to pos.
        Dim encodedCmdLenBytes As Byte() = encoder.GetBytes(subject._cmdPreEncodeLen.ToString(cLenFormat))
        pos += encodedCmdLenBytes.Length
        Dim commandLen As Byte() = encoder.GetBytes(subject._cmdPreZipLen.ToString(cLenFormat))
        pos += commandLen.Length

        Dim imageFileCount As Integer = subject._imageFileRefCollection.Count
        Dim imageFileCountBytes As Byte() = encoder.GetBytes(imageFileCount.ToString(cLenFormat))
        pos += imageFileCountBytes.Length

        ' The three lists hold the encoded name, name length and file length of each image, so the
        ' second pass can write them in the same order after pos has been written.
        If imageFileCount > 0 Then
            fileNames = New ArrayList
            fileNameLens = New ArrayList
            filePreZipLens = New ArrayList

            ' For each image file used in this report
            For Each imageFileRef As PrintReportImageFileRef In subject._imageFileRefCollection
                ' Name lengths are stored as UTF-8 byte counts, which is what the reader needs to
                ' slice the name back out of the header block.
                fileNameAndPath = encoder.GetBytes(imageFileRef.ImgFileNameAndPath)
                pos += fileNameAndPath.Length
                fileNameAndPathLen = encoder.GetBytes(fileNameAndPath.Length.ToString(cLenFormat))
                pos += fileNameAndPathLen.Length
                ' A length already recorded on the reference is used as is. Otherwise the current
                ' file size is taken, which GetFileLength gives as 0 for a missing file.
                If imageFileRef.ImgFilePreZipLen > 0 Then
                    filePreZipLen = encoder.GetBytes(imageFileRef.ImgFilePreZipLen.ToString(cLenFormat))
                Else
                    Dim imageFileLength As Long = GetFileLength(imageFileRef.ImgFileNameAndPath)
                    filePreZipLen = encoder.GetBytes(imageFileLength.ToString(cLenFormat))
                End If
                pos += filePreZipLen.Length

                ' save this info for later
                fileNames.Add(fileNameAndPath)
                ' Index i in fileNames, fileNameLens and filePreZipLens refers to the same image,
                ' and the write loop depends on that alignment.
                fileNameLens.Add(fileNameAndPathLen)
                filePreZipLens.Add(filePreZipLen)
            Next
        End If

        ' At this point pos == beginning of rest of message
        If s_bUseCompression Then
            ' The flag byte and the pos field are written straight to the caller's stream before
            ' any gzip wrapper exists, so the reader can parse them without decompressing.
            serializationStream.WriteByte(1)
        Else
            serializationStream.WriteByte(0)
        End If

        ' The reader reads exactly this many bytes as the header block before it starts reading
        ' image bodies.
        Dim posBytes As Byte() = encoder.GetBytes(pos.ToString(cLenFormat))
        serializationStream.Write(posBytes, 0, posBytes.Length)

        ' write the rest of the stream out, zipped
        Dim stmZipped As Stream

        ' Without compression, the remaining fields go straight into the caller's stream, which is
        ' left open for the caller.
        If Not s_bUseCompression Then
            stmZipped = serializationStream
        Else
            ' Everything written from here on, header fields and image bodies alike, passes
            ' through one gzip stream.
            stmZipped = New GZipStream(serializationStream, CompressionMode.Compress)
        End If

        ' The field order here must match DoDeserialize: character count, byte count, command
        ' bytes, image count, then name length, name and file length for each image.
        stmZipped.Write(encodedCmdLenBytes, 0, encodedCmdLenBytes.Length)
        stmZipped.Write(commandLen, 0, commandLen.Length)

        ' The command is written in whole 4096-byte chunks plus a tail, for example 10000 bytes
        ' gives 2 chunks and a 1808-byte remainder starting at offset 8192.
        Dim cycles As Integer = printCommandBytes.Length \ cDefaultBufferSize
        Dim remainder As Integer = printCommandBytes.Length Mod cDefaultBufferSize

        If cycles > 0 Then
            ' write the command out in buffer size chunks
            For fpos As Integer = 0 To cycles - 1
                ' this will do the compression
                stmZipped.Write(printCommandBytes, fpos * cDefaultBufferSize, cDefaultBufferSize)
            Next
        End If

        If remainder > 0 Then
            ' write out the remaining command bytes that did not fit into a full cycle
            stmZipped.Write(printCommandBytes, printCommandBytes.Length - remainder, remainder)
        End If

        ' The image count closes the fixed part of the header; the per-image triples that follow
        ' complete the pos bytes measured above.
        stmZipped.Write(imageFileCountBytes, 0, imageFileCountBytes.Length)
        ' At this point the zipped stream is open and zero or more images will be streamed in

        For imageLoop As Integer = 0 To imageFileCount - 1
            ' write out the length of the next image file name data
            Dim imageFileNmLen As Byte() = fileNameLens(imageLoop)

            ' Each image contributes its name length, its name bytes and its file length, in that
            ' order.
            stmZipped.Write(imageFileNmLen, 0, imageFileNmLen.Length)

            ' write out the next image file name data
            Dim imageFileNm As Byte() = fileNames.Item(imageLoop)

            stmZipped.Write(imageFileNm, 0, imageFileNm.Length)

            ' write out the length of the next image file
            Dim imageLen As Byte() = filePreZipLens(imageLoop)
            stmZipped.Write(imageLen, 0, imageLen.Length)

        Next

        ' Image bodies follow the whole header in the same collection order, so the reader can
        ' consume them one after another.
        For imageLoop As Integer = 0 To imageFileCount - 1
            ' write out the next image file
            If File.Exists(subject._imageFileRefCollection(imageLoop).ImgFileNameAndPath) Then
                ' Each file is copied in 4096-byte reads until Read returns 0, and is closed in
                ' Finally even if a write fails.
                Dim strmImage As Stream
                Dim imageFileInfo As New FileInfo(subject._imageFileRefCollection(imageLoop).ImgFileNameAndPath)
                strmImage = imageFileInfo.OpenRead()
                Try
                    Dim inputBuffer(cDefaultBufferSize - 1) As Byte
                    Dim numImageBytesRead As Integer
                    ' this will do the compresssion
                    Do
                        numImageBytesRead = strmImage.Read(inputBuffer, 0, inputBuffer.Length)
                        If numImageBytesRead > 0 Then
                            stmZipped.Write(inputBuffer, 0, numImageBytesRead)
                        End If
                    Loop While numImageBytesRead > 0
                Finally
                    strmImage.Close()
                End Try
            End If
        Next

        ' close out the zipped stream now that we're done
        If s_bUseCompression Then stmZipped.Close()

        ' Closing the gzip stream before this point flushes the compressed tail; the lists are
        ' then cleared because their contents have all been written.
        If imageFileCount > 0 Then
            ' There is no need to keep these newly allocated arrayLists around since 
            ' we've already streamed out their contents
            ' Let the 'earlier than it could have been' garbage collection occur
            fileNames.Clear()
            fileNameLens.Clear()
            filePreZipLens.Clear()
        End If
    End Sub

    ' Deserializes the supplied stream into a PrintReportHeader object.
    Public Shared Function Deserialize(ByVal deserializationStream As Stream) As PrintReportHeader
        ' The image bodies are kept in memory as MemoryStreams, because DoDeserialize receives no
        ' directory.
        If deserializationStream Is Nothing Then
            Throw New ArgumentException("Deserialize requires a valid stream")
        End If

        Dim result As PrintReportHeader
        result = DoDeserialize(deserializationStream, Nothing)

        Return result
    End Function

    ''' <summary>
    ''' Passes a directory so that DoDeserialize writes each image body to a file there instead of
    ''' keeping it in memory.
    ''' </summary>
    Public Shared Function DeserializeWithFiles(ByVal deserializationStream As Stream, ByVal filePath As String) As PrintReportHeader
        If deserializationStream Is Nothing Then
            Throw New ArgumentException("DeserializeWithFiles requires a valid stream")
        End If

        If filePath Is Nothing Then
            Throw New ArgumentException("DeserializeWithFiles requires a filePath parameter")
        End If

        Dim result As PrintReportHeader
        result = DoDeserialize(deserializationStream, filePath)

        Return result
    End Function

    Private Shared Function GetLocalFileName(ByVal fileNameAndPath As String, ByVal newPath As String) As String
        Dim result As String

        ' Only the file name is kept and the sender's directory is dropped, for example
        ' "C:\imgs\logo.bmp" with "D:\cache" gives "D:\cache\logo.bmp".
        result = System.IO.Path.Combine(newPath, Path.GetFileName(fileNameAndPath))

        Return result
    End Function

    ''' <summary>
    ''' Reads exactly length bytes, looping because a Read, especially from a GZipStream, may return
    ''' fewer bytes than asked.
    ''' </summary>
    Private Shared Function ReadBlock(ByVal source As Stream, ByVal length As Long) As Byte()
        ' A negative length from a parsed field is rejected, while a length of 0 returns an empty
        ' array without reading.
        If length < 0 Then
            Throw New InvalidDataException("Invalid block length: " & length)
        End If
        Dim block As New MemoryStream()
        Dim buffer(cDefaultBufferSize - 1) As Byte
        Dim remaining As Long = length
        While remaining > 0
            ' Each read asks for at most one buffer or the bytes still owed, so it never consumes
            ' data that belongs to the next field.
            Dim numRead As Integer = source.Read(buffer, 0, CInt(Math.Min(remaining, CLng(buffer.Length))))
            ' A stream that ends before length bytes arrive raises an error naming how many bytes
            ' were received.
            If numRead <= 0 Then
                Throw New EndOfStreamException("Bytes requested: " & length & " Bytes returned: " & (length - remaining))
            End If
            block.Write(buffer, 0, numRead)
            remaining -= numRead
        End While
        Return block.ToArray()
    End Function

    ''' <summary>
    ''' Returns 0 rather than throwing for a missing file, so a missing image is announced with a
    ''' zero length.
    ''' </summary>
    Private Shared Function GetFileLength(ByVal fileNameAndPath As String) As Long
        Dim result As Long
        If File.Exists(fileNameAndPath) Then
            Dim oImageFileInfo As New FileInfo(fileNameAndPath)
            result = oImageFileInfo.Length
        Else
            result = 0
        End If

        Return result
    End Function
    ''' <summary>
    ''' Parses the layout written by SerializeAndZip. currentStep names the field being read so that
    ''' any failure is rethrown with that label.
    ''' </summary>
    Private Shared Function DoDeserialize(ByVal deserializationStream As Stream, ByVal filePath As String) As PrintReportHeader
        Dim msg As New PrintReportHeader
        Dim currentStep As String = Nothing
        ' Starts True so the directory is checked only once, before the first image is written;
        ' after that the flag is turned off.
        Dim bPrintImageFilesLocally As Boolean = True
        Try

            Dim decoder As Encoding = Encoding.UTF8
            Dim bCompressed As Integer
            Dim ignoreLen As Integer
            Dim printCommandLenEncoded As Integer
            Dim printFileCount As Integer
            Dim nAvailableBytes As Integer
            Dim imgFileNameLenDecodedAsInt As Integer
            Dim imgPreZipLenDecodedAsInt As Integer

            ' Any value other than 1 is treated as uncompressed, including -1 returned by ReadByte
            ' when the stream is empty.
            bCompressed = deserializationStream.ReadByte()
            currentStep = "Encoded Header Length"
            ' The header length is read from the raw stream before any gzip wrapper, matching
            ' where the writer placed it.
            Dim preHeaderLenByte As Byte() = ReadBlock(deserializationStream, cLenFormat.Length)
            ignoreLen = Integer.Parse(decoder.GetString(preHeaderLenByte, 0, preHeaderLenByte.Length))

            Dim binaryInput As Stream
            If bCompressed <> 1 Then
                binaryInput = deserializationStream
            Else
                binaryInput = New GZipStream(deserializationStream, CompressionMode.Decompress)
            End If

            currentStep = "Header decompression"
            nAvailableBytes = 0
            ' The whole header, which is the pos bytes the writer measured, is read into memory at
            ' once; what remains on binaryInput is only the image bodies.
            Dim ba As Byte() = ReadBlock(binaryInput, ignoreLen)
            nAvailableBytes = ba.Length

            Dim imageLoop As Integer
            Dim posOnWire = 0

            currentStep = "Print command pre-encoded length"
            ' Each numeric field is decoded as 20 bytes of text at posOnWire, and posOnWire then
            ' moves past it.
            msg._cmdPreEncodeLen = Integer.Parse(decoder.GetString(ba, posOnWire, cLenFormat.Length))
            posOnWire += cLenFormat.Length

            currentStep = "Print command pre-compressed length"
            msg._cmdPreZipLen = Integer.Parse(decoder.GetString(ba, posOnWire, cLenFormat.Length))
            posOnWire += cLenFormat.Length

            currentStep = "unencode Print command"
            ' The command is decoded from its UTF-8 byte count, not from the character count read
            ' just before.
            msg._printCommands = decoder.GetString(ba, posOnWire, msg._cmdPreZipLen)

            posOnWire += msg._cmdPreZipLen

            currentStep = "image file count"
            printFileCount = Integer.Parse(decoder.GetString(ba, posOnWire, cLenFormat.Length))
            posOnWire += + cLenFormat.Length
            For imageLoop = 0 To printFileCount - 1
                Dim imgRef As New PrintReportImageFileRef
                Dim strLoop As String = imageLoop.ToString

                ' Read in the length of the next image file name
                currentStep = "Image FileName length: " & strLoop
                imgFileNameLenDecodedAsInt = Integer.Parse(decoder.GetString(ba, posOnWire, cLenFormat.Length))
                posOnWire += + cLenFormat.Length

                ' Read in the next image file name
                currentStep = "Image FileName: " & strLoop
                ' The name is sliced out by its byte length, so multi-byte characters in the path
                ' survive the round trip.
                imgRef.ImgFileNameAndPath = decoder.GetString(ba, posOnWire, imgFileNameLenDecodedAsInt)
                posOnWire += + imgFileNameLenDecodedAsInt

                ' read in the next image file pre zipped length
                currentStep = "Image File length: " & strLoop
                imgRef.ImgFilePreZipLen = Long.Parse(decoder.GetString(ba, posOnWire, cLenFormat.Length))
                posOnWire += + cLenFormat.Length
                ' Each image body is read from binaryInput right after its header triple is
                ' parsed; because the header block is already in memory, these reads consume the
                ' bodies in collection order.
                If filePath Is Nothing Then
                    imgRef.ImgLocalFileNameAndPath = imgRef.ImgFileNameAndPath
                    ' In memory mode the stored path doubles as the local name, and the body
                    ' becomes a MemoryStream that DrawImage can rewind.
                    Dim fileBytes As Byte() = ReadBlock(binaryInput, imgRef.ImgFilePreZipLen)
                    imgRef.ImgStream = New MemoryStream(fileBytes)
                Else
                    If bPrintImageFilesLocally Then
                        If Not Directory.Exists(filePath) Then
                            Throw New FileNotFoundException("The local file path for the image files must exist already: " & filePath)
                        Else
                            bPrintImageFilesLocally = False
                        End If
                    End If
                    Dim outputBuffer(cDefaultBufferSize - 1) As Byte
                    currentStep = "Original filename: [" & imgRef.ImgFileNameAndPath & "] newPath: [" & filePath & "]"
                    Dim bCachedExists As Boolean = False
                    ' Any existing file of the same name and the same length is reused as is. A
                    ' file of another length is deleted, after clearing ReadOnly so the delete can
                    ' succeed.
                    imgRef.ImgLocalFileNameAndPath = GetLocalFileName(imgRef.ImgFileNameAndPath, filePath)
                    If File.Exists(imgRef.ImgLocalFileNameAndPath) Then
                        Dim imageFileInfoExisting As New FileInfo(imgRef.ImgLocalFileNameAndPath)
                        If imageFileInfoExisting.Length <> imgRef.ImgFilePreZipLen Then
                            If (imageFileInfoExisting.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                                imageFileInfoExisting.Attributes = imageFileInfoExisting.Attributes And Not FileAttributes.ReadOnly
                            End If
                            imageFileInfoExisting.Delete()
                        Else
                            bCachedExists = True
                        End If
                    End If
                    ' Otherwise the body is copied into a new file in chunks of at most 4096
                    ' bytes.
                    If Not bCachedExists Then
                        Dim oPrintFile As New FileStream(imgRef.ImgLocalFileNameAndPath, FileMode.Create, FileAccess.Write)
                        Try
                            Dim numImageBytesRead As Integer
                            Dim numImageBytesWritten As Long = 0
                            Dim bytesToRead As Integer
                            Do
                                ' Reads a full buffer until fewer than 4096 bytes remain, then
                                ' exactly the rest. For a 5000-byte image, it reads 4096 bytes and
                                ' then 904.
                                bytesToRead = If(numImageBytesWritten < imgRef.ImgFilePreZipLen - cDefaultBufferSize, cDefaultBufferSize, (imgRef.ImgFilePreZipLen - numImageBytesWritten))
                                numImageBytesRead = binaryInput.Read(outputBuffer, 0, bytesToRead)
                                ' A stream that ends early is reported with the byte count
                                ' actually written.
                                If numImageBytesRead <= 0 AndAlso numImageBytesWritten < imgRef.ImgFilePreZipLen Then
                                    oPrintFile.Close()
                                    Throw New EndOfStreamException("Bytes requested: " & imgRef.ImgFilePreZipLen & " Bytes returned: " & numImageBytesWritten)
                                End If
                                numImageBytesWritten += numImageBytesRead
                                oPrintFile.Write(outputBuffer, 0, numImageBytesRead)
                            Loop While numImageBytesWritten < imgRef.ImgFilePreZipLen
                        Finally
                            oPrintFile.Close()
                        End Try
                    End If
                End If
                ' attach the image file reference to the collection
                msg._imageFileRefCollection.Add(imgRef)
            Next

        Catch ex As Exception
            ' Every failure is wrapped with the step label, so the inner exception keeps the
            ' original cause.
            Throw New Exception("Deserialization failure: " & currentStep, ex)
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' Renders the command fragment to a new bitmap, which the caller must dispose; the font, pen
    ''' and brush built here are disposed before returning.
    ''' </summary>
    Public Function ToBitmap(ByVal foreColor As Color, ByVal backColor As Color) As Bitmap
        GC.Collect()

        Dim bitmapWidth As Integer = 10
        Dim bitmapHeight As Integer = 10

        Dim image As Bitmap = Nothing
        Dim g As Graphics = Nothing

        ' Text is drawn in an 8-point generic sans-serif font until an f element changes it.
        If _font Is Nothing Then _font = New Font(FontFamily.GenericSansSerif, 8.0F, Drawing.FontStyle.Regular)

        ' An existing pen and brush are recoloured rather than recreated, so every line and text
        ' element is drawn in foreColor.
        If _pen Is Nothing Then
            _pen = New Pen(foreColor)
        Else
            _pen.Color = foreColor
        End If

        If _brush Is Nothing Then
            _brush = New SolidBrush(foreColor)
        Else
            _brush.Color = foreColor
        End If

        ' Reading with an element context lets the command string hold several top-level elements
        ' rather than one root.
        Dim reader As New XmlTextReader(_printCommands, XmlNodeType.Element, Nothing)

        While reader.Read
            If reader.NodeType = XmlNodeType.Element Then
                Dim name As String = reader.Name.ToLower
                Select Case name
                    Case "report"
                        If reader.HasAttributes Then
                            For i As Integer = 0 To reader.AttributeCount - 1
                                reader.MoveToAttribute(i)
                                Dim attr As String = reader.Name.ToLower
                                Dim value As String = reader.Value
                                Select Case attr
                                    Case "width"
                                        bitmapWidth = Xml.XmlConvert.ToInt32(value)
                                    Case "height"
                                        bitmapHeight = Xml.XmlConvert.ToInt32(value)
                                    Case "printerdpi"
                                        ' printerdpi replaces the default of 203 that ChangeFont
                                        ' uses to scale font sizes.
                                        _printerDPI = Xml.XmlConvert.ToInt32(value)
                                End Select
                            Next
                            ' move back from attribute to the original node so subsequent read works
                            reader.MoveToElement()
                        End If
                        ' if we haven't moved past the image total memory that the operating system allows us
                        ' to use for this application, OutOfMemoryExceptions will be thrown trying to create
                        ' the image
                        If Not g Is Nothing Then
                            ' A second report element replaces the canvas, so the previous
                            ' graphics and bitmap are released first.
                            g.Dispose()
                            g = Nothing
                        End If

                        If Not image Is Nothing Then
                            image.Dispose()
                        End If

                        GC.Collect()
                        GC.WaitForPendingFinalizers()

                        Try
                            ' The bitmap is one pixel wider than the declared width; with no width
                            ' or height attributes it is 11 by 10.
                            image = New Bitmap(bitmapWidth + 1, bitmapHeight)
                            g = Graphics.FromImage(image)
                            g.Clear(backColor)
                        Catch oom As OutOfMemoryException
                            Throw New Exception("PrintReportHeader: Not Enough Memory to Generate Bitmap of Size " & bitmapWidth.ToString & "x" & bitmapHeight.ToString & "." & vbCrLf & "Current GC.GetTotalMemory = " & GC.GetTotalMemory(False).ToString, oom)
                        Catch ex As Exception
                            Throw ex
                        End Try

                    ' Element names were lowered, so "DL" and "dl" both draw a line.
                    Case "dl"
                        DrawLine(reader, g)
                    Case "dt"
                        DrawText(reader, g)
                    Case "di"
                        DrawImage(reader, g)
                    Case "f"
                        ' The bitmap's horizontal DPI is passed so that ChangeFont can scale point
                        ' sizes from printer DPI to canvas DPI.
                        ChangeFont(reader, g.DpiX)
                End Select
            End If
        End While

        ' The graphics, reader, font, pen and brush are released here, but the bitmap itself is
        ' returned to the caller.
        If Not g Is Nothing Then
            g.Dispose()
            g = Nothing
        End If

        If Not reader Is Nothing Then
            reader.Close()
        End If

        If Not _font Is Nothing Then
            _font.Dispose()
            _font = Nothing
        End If

        If Not _pen Is Nothing Then
            _pen.Dispose()
            _pen = Nothing
        End If

        If Not _brush Is Nothing Then
            _brush.Dispose()
            _brush = Nothing
        End If

        GC.Collect()

        Return image
    End Function

    ''' <summary>
    ''' Attributes x, y, w and h give the target box, n gives the image name, and a gives the
    ''' alignment, which defaults to MidCenter.
    ''' </summary>
    Private Sub DrawImage(ByVal reader As XmlTextReader, ByVal gx As Graphics)
        Dim name As String = ""
        Dim ax As Alignment = Alignment.MidCenter
        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim width As Integer = 0
        Dim height As Integer = 0

        If reader.HasAttributes Then
            For i As Integer = 0 To reader.AttributeCount - 1
                reader.MoveToAttribute(i)
                Dim attr As String = reader.Name.ToLower
                Dim value As String = reader.Value
                Select Case attr
                    Case "x"
                        x = Xml.XmlConvert.ToInt32(value)
                    Case "y"
                        y = Xml.XmlConvert.ToInt32(value)
                    Case "w"
                        width = Xml.XmlConvert.ToInt32(value)
                    Case "h"
                        height = Xml.XmlConvert.ToInt32(value)
                    Case "n"
                        name = value
                    Case "a"
                        ax = CType(Xml.XmlConvert.ToInt32(value), Alignment)
                End Select
            Next

            ' move back from attribute to the original node so subsequent read works
            reader.MoveToElement()

        End If

        Dim image As Bitmap = Nothing
        If name.Length > 0 Then
            ' A name that exists on disk is loaded directly; otherwise it is looked up in the
            ' image collection.
            If File.Exists(name) Then
                image = New Bitmap(name)
            Else
                Dim imageFileRef As PrintReportImageFileRef = _imageFileRefCollection.Item(name)
                If Not imageFileRef Is Nothing Then
                    If Not imageFileRef.ImgStream Is Nothing Then
                        ' The stream is rewound because an earlier di element naming the same
                        ' image may have already read it to the end.
                        imageFileRef.ImgStream.Position = 0
                        image = New Bitmap(imageFileRef.ImgStream)
                    ElseIf File.Exists(imageFileRef.ImgLocalFileNameAndPath) Then
                        image = New Bitmap(imageFileRef.ImgLocalFileNameAndPath)
                    End If
                End If
            End If
        End If
        If Not image Is Nothing Then
            ' An image larger than the box in either dimension is scaled into the box and ignores
            ' the alignment; a smaller one is placed by alignment at its own size.
            If image.Width > width Or image.Height > height Then
                gx.DrawImage(image, New Rectangle(x, y, width, height), New Rectangle(0, 0, image.Width, image.Height), GraphicsUnit.Pixel)
            Else
                NorlanorDraw.DrawImageAligned(image, ax, New Rectangle(x, y, width, height), gx)
            End If

            ' The bitmap is disposed after each draw because a new one is loaded for every
            ' element.
            image.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Draws from (x1, y1) to (x2, y2) with the shared pen; a missing coordinate counts as 0, and
    ''' an element with no attributes draws nothing.
    ''' </summary>
    Private Sub DrawLine(ByVal reader As XmlTextReader, ByVal gx As Graphics)
        If reader.HasAttributes Then
            Dim x1 As Integer = 0
            Dim x2 As Integer = 0
            Dim y1 As Integer = 0
            Dim y2 As Integer = 0

            For i As Integer = 0 To reader.AttributeCount - 1
                reader.MoveToAttribute(i)
                Dim attr As String = reader.Name.ToLower
                Dim value As String = reader.Value
                Select Case attr
                    Case "x1"
                        x1 = Xml.XmlConvert.ToInt32(value)
                    Case "x2"
                        x2 = Xml.XmlConvert.ToInt32(value)
                    Case "y1"
                        y1 = Xml.XmlConvert.ToInt32(value)
                    Case "y2"
                        y2 = Xml.XmlConvert.ToInt32(value)
                End Select
            Next

            ' move back from attribute to the original node so subsequent read works
            reader.MoveToElement()

            gx.DrawLine(_pen, x1, y1, x2, y2)

        End If

    End Sub

    ''' <summary>
    ''' Attribute t gives the text and ww turns on wrapping, which is off by default. Unlike
    ''' DrawLine, this draws even with no attributes, using empty text in a zero-size box.
    ''' </summary>
    Private Sub DrawText(ByVal reader As XmlTextReader, ByVal gx As Graphics)
        Dim textWrapped As Boolean = False
        Dim ax As Alignment = Alignment.MidLeft

        Dim text As String = ""
        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim width As Integer = 0
        Dim height As Integer = 0

        If reader.HasAttributes Then
            For i As Integer = 0 To reader.AttributeCount - 1
                reader.MoveToAttribute(i)
                Dim attr As String = reader.Name.ToLower
                Dim value As String = reader.Value

                Select Case attr
                    Case "x"
                        x = Xml.XmlConvert.ToInt32(value)
                    Case "y"
                        y = Xml.XmlConvert.ToInt32(value)
                    Case "w"
                        width = Xml.XmlConvert.ToInt32(value)
                    Case "h"
                        height = Xml.XmlConvert.ToInt32(value)
                    Case "a"
                        ax = CType(Xml.XmlConvert.ToInt32(value), Alignment)
                    Case "ww"
                        textWrapped = Xml.XmlConvert.ToBoolean(value.ToLower)
                    Case "t"
                        text = value
                End Select
            Next

            ' move back from attribute to the original node so subsequent read works
            reader.MoveToElement()

        End If

        NorlanorDraw.DrawStringAligned(text, _font, _brush, ax, New Rectangle(x, y, width, height), gx, textWrapped)

    End Sub

    ''' <summary>
    ''' Shared drawing state, created at the start of ToBitmap, updated by ChangeFont and disposed
    ''' at the end of ToBitmap.
    ''' </summary>
    Dim _font As Font
    Dim _pen As Pen
    Dim _brush As SolidBrush

    ''' <summary>
    ''' Used when the report element gives no printerdpi attribute.
    ''' </summary>
    Dim _printerDPI As Integer = 203

    ''' <summary>
    ''' Attributes not given keep the current font's name, size and style, so an f element with only
    ''' b="true" keeps the face and size but adds bold.
    ''' </summary>
    Private Sub ChangeFont(ByVal reader As XmlTextReader, ByVal dpiX As Single)
        Dim name As String = _font.Name
        Dim size As Single = _font.Size
        Dim isBold As Boolean = False
        If (_font.Style And FontStyle.Bold) <> 0 Then isBold = True
        Dim isItalic As Boolean = False
        If (_font.Style And FontStyle.Italic) <> 0 Then isItalic = True
        Dim isUnderline As Boolean = False
        If (_font.Style And FontStyle.Underline) <> 0 Then isUnderline = True

        If Not reader.HasAttributes Then Return

        For i As Integer = 0 To reader.AttributeCount - 1
            reader.MoveToAttribute(i)
            Dim attr As String = reader.Name.ToLower
            Dim value As String = reader.Value
            Select Case attr
                Case "n"
                    name = value
                Case "s"
                    size = Xml.XmlConvert.ToSingle(value)
                Case "b"
                    isBold = Xml.XmlConvert.ToBoolean(value.ToLower)
                Case "i"
                    isItalic = Xml.XmlConvert.ToBoolean(value.ToLower)
                Case "u"
                    isUnderline = Xml.XmlConvert.ToBoolean(value.ToLower)
            End Select
        Next

        ' move back from attribute to the original node so subsequent read works
        reader.MoveToElement()

        _font.Dispose()

        Dim bFontStyle As FontStyle = 0
        If isBold Then bFontStyle = bFontStyle Or FontStyle.Bold
        If isItalic Then bFontStyle = bFontStyle Or FontStyle.Italic
        If isUnderline Then bFontStyle = bFontStyle Or FontStyle.Underline

        ' Scales size by the ratio of printer DPI to canvas DPI, then by 0.78 unless the two
        ' match. For example, 8 points at 203 printer DPI on a 96 DPI canvas gives 8 × 203 / 96 ≈
        ' 16.92, then 13.20.
        If _printerDPI <> 96 Then
            size = size * (_printerDPI / dpiX)
        End If

        If _printerDPI <> 96 AndAlso _printerDPI <> dpiX Then
            Dim sizeAdjustment As Single = 0.78
            size = size * sizeAdjustment ' size to fit a 96 dpi screen
        End If

        If Not _font Is Nothing Then
            _font.Dispose()
            _font = Nothing
        End If

        ' The new font takes the combined style flags, which are 0 (Regular) when none of b, i and
        ' u is true.
        _font = New Font(name, size, bFontStyle)
    End Sub

End Class
End Namespace
