Option Explicit On
Imports System
Imports System.IO
Namespace RenveRioExamples
Public Class SaveLargFileToSQLBLOB
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub lnkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkButton.Click
        Response.ClearHeaders()
        Response.Clear()

        Response.ContentType = "application/octet-stream"
        Response.AddHeader("Content-Disposition", "attachment; filename=""" & Server.HtmlDecode(lnkButton.Text) & """")

        Response.BufferOutput = False
        Server.ScriptTimeout = 3600
        RetrieveFileFromSQLBlob(Server.HtmlDecode(lnkButton.Text), Response.OutputStream)

        Response.Close()
    End Sub

    Private Sub lnkButton_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkButton.PreRender
        Response.BufferOutput = True
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        lblResponse.Text = ""
        lblSQLReadWriteError.Text = ""

        ' Get associated Upload object instance (uploaded)
        Dim u As MeltaNix.RenveRio.Upload = MeltaNix.RenveRio.UploadsManager.GetUpload()

        Dim uploadFolder As String = Server.MapPath("") + "\UploadedFiles\"

        ' Check for Upload object state
        If Not (u Is Nothing) AndAlso u.Status.State = MeltaNix.RenveRio.UploadState.Complete Then
            ' Working with files if any file were uploaded
            Dim i As Integer
            For i = 0 To u.UploadedFiles.Count - 1
                ' Get i-th file
                Dim uploadFile As MeltaNix.RenveRio.UploadedFile = u.UploadedFiles(i)
                Dim bSavedToSQL As Boolean = SaveFileToSQLBlob(uploadFile.QualifiedFileName, New System.IO.FileStream(uploadFile.StoredFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read))

                If bSavedToSQL Then
                    lblResponse.Text += "File uploaded successfully and saved to a data base. Download "
                    lnkButton.Text = Server.HtmlEncode(uploadFile.QualifiedFileName)

                    ' Deletes temporary stored file 
                    File.Delete(uploadFile.StoredFileName)
                Else
                    ' Saves the file by default to your application Virtual path
                    ' with replacing file if file with the same name is already saved there
                    uploadFile.SaveAs(uploadFolder + uploadFile.QualifiedFileName, True)

                    lblResponse.Text += "File uploaded successfully: <br />"
                    lblResponse.Text += "File was saved as: " + Server.HtmlEncode(uploadFile.StoredFileName) + "<br />"
                    ' Note: Be sure HTML-encoding file name while displaying it
                    lblResponse.Text += "Client file name: " + Server.HtmlEncode(uploadFile.ClientFileName) + "<br />"
                    lblResponse.Text += "Content type: " + Server.HtmlEncode(uploadFile.ContentType) + "<br />"
                    lblResponse.Text += "File size: " + CStr(uploadFile.ContentLength) + "<br /><br />"
                End If
            Next
            If u.UploadedFiles.Count = 0 Then
                lblResponse.Text += "You doesn't selected any file."
            End If
        Else
            ' Output error message since the upload is not successful
            lblResponse.Text += "Upload is unsuccessful! <br />"
            ' Outputs additional information on error if any
            If Not (u Is Nothing) AndAlso u.LastError IsNot Nothing Then
                lblResponse.Text += "Upload state: " + u.Status.State.ToString() + "<br />"
                lblResponse.Text += "An error was occurred: " + u.LastError.Message
            End If
        End If

    End Sub

    Private Function RetrieveFileFromSQLBlob(ByVal fileName As String, ByRef outputStream As Stream) As Boolean
        Dim bSuccess As Boolean = False
        Dim SQLConnection As System.Data.SqlClient.SqlConnection = Nothing

        Try

            ' Connect to the database
            SQLConnection = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("RenveRioExamples").ConnectionString)

            ' Create fist query to assign image size to variable
            Dim SQLSELECTCommand As New System.Data.SqlClient.SqlCommand _
            ("SELECT @Length=DataLength(FileData) FROM dbo.UploadedFiles WHERE FileName=@FileName", SQLConnection)
            SQLSELECTCommand.Parameters.AddWithValue("@FileName", fileName)
            Dim param As System.Data.SqlClient.SqlParameter
            param = SQLSELECTCommand.Parameters.Add("@Length", System.Data.SqlDbType.Int)
            param.Direction = Data.ParameterDirection.Output

            ' Open the SQL connection
            SQLConnection.Open()
            ' Run query
            SQLSELECTCommand.ExecuteNonQuery()

            ' Checks for data in stream
            If param.Value Is Nothing OrElse IsDBNull(param.Value) Then
                SQLConnection.Close()
                Return bSuccess
            End If

            ' Get stored data by chunks
            Dim blockSize As Integer = 8192
            ' Define SQL command to retrieving, iterating over BLOB field using Substring
            Dim SQLRetrieve As New System.Data.SqlClient.SqlCommand _
            ("SELECT SUBSTRING(FileData, @Offset, @Length) FROM dbo.UploadedFiles WHERE FileName = @FileName", SQLConnection)
            SQLRetrieve.Parameters.AddWithValue("@FileName", fileName)

            Dim paramOffset As System.Data.SqlClient.SqlParameter
            paramOffset = SQLRetrieve.Parameters.Add("@Offset", System.Data.SqlDbType.Int)
            Dim paramRetrieveLength As System.Data.SqlClient.SqlParameter
            paramRetrieveLength = SQLRetrieve.Parameters.Add("@Length", System.Data.SqlDbType.Int)

            Dim nStartOffset As Integer = 0

            ' Convert parameter value to integer
            Dim nBlobSize As Integer = Convert.ToInt32(param.Value)
            ' Adds large file content length
            Response.AddHeader("Content-Length", nBlobSize.ToString())
            paramOffset.Value = nStartOffset

            Do
                ' Checks if the client is still connected
                If Response.IsClientConnected Then
                    ' If the rest of file is big enough to read it as one block
                    If nBlobSize - nStartOffset >= blockSize Then
                        paramRetrieveLength.Value = blockSize
                    Else
                        ' if the rest of file is less then blockSize
                        paramRetrieveLength.Value = nBlobSize - nStartOffset + 1
                    End If
                    ' Retrieves file data block from a data base
                    Dim reader As System.Data.SqlClient.SqlDataReader = SQLRetrieve.ExecuteReader(CommandBehavior.SingleResult)
                    ' Reads DataReader 1 - as the first and only row
                    reader.Read()
                    ' Read the chunk into an array of bytes.
                    Dim outByte As Byte() = CType(reader(0), Byte())
                    ' Stream out the buffer
                    outputStream.Write(outByte, 0, outByte.Length)
                    Response.Flush()
                    ' Close the SQL DataReader, so we can reuse the Command object.
                    reader.Close()

                    ' Increase start position in bytes with count of bytes received
                    nStartOffset += Convert.ToInt32(paramRetrieveLength.Value)
                    ' Updates @Offset parameter to pass to Sub String function
                    paramOffset.Value = nStartOffset
                Else
                    ' Close the SQL connection
                    SQLConnection.Close()

                    Return bSuccess
                End If
            Loop While nBlobSize > nStartOffset

            ' Closes the SQL connection
            SQLConnection.Close()
            bSuccess = True

        Catch ex As System.Data.SqlClient.SqlException
            lblSQLReadWriteError.Text = ex.Message
        Finally
            If SQLConnection IsNot Nothing Then
                SQLConnection.Close()
            End If
        End Try

        Return bSuccess

    End Function


    Private Function SaveFileToSQLBlob(ByVal fileName As String, ByRef fileStream As System.IO.FileStream) As Boolean
        ' The number of bytes to read/write at a time.
        Dim blockSize As Integer = 8192
        Dim bSuccess As Boolean = False

        ' This is the reader for the file.
        Dim br As BinaryReader = Nothing

        Dim SQLConnection As System.Data.SqlClient.SqlConnection = Nothing

        Try

            ' Connect to the database
            SQLConnection = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("RenveRioExamples").ConnectionString)

            ' We will insert the record if it doesn't exist.
            ' First, SELECT COUNT(*) FROM the record. If the result is 1,
            ' there is an image in the right place to update, otherwise we
            ' need to INSERT a record
            Dim SQLCommandSelectCount As New System.Data.SqlClient.SqlCommand _
            ("SELECT COUNT(*) FROM dbo.UploadedFiles WHERE FileName=@FileName", SQLConnection)
            SQLCommandSelectCount.Parameters.AddWithValue("@FileName", fileName)

            SQLConnection.Open()

            Dim nCount As Integer = CInt(SQLCommandSelectCount.ExecuteScalar())

            Dim SQLCommandFirstFileChunk As System.Data.SqlClient.SqlCommand

            If (nCount <> 1) Then
                ' We need to insert the record to append to.
                SQLCommandFirstFileChunk = New System.Data.SqlClient.SqlCommand _
                ("INSERT INTO dbo.UploadedFiles (FileName, FileData) VALUES (@FileName, 0x0)", SQLConnection)
            Else
                ' We need to reset the record to append to.
                SQLCommandFirstFileChunk = New System.Data.SqlClient.SqlCommand _
                ("UPDATE dbo.UploadedFiles SET FileData = 0x0 WHERE FileName = @FileName", SQLConnection)
            End If
            SQLCommandFirstFileChunk.Parameters.AddWithValue("@FileName", fileName)

            ' Execute This First Chunk SQL Command
            SQLCommandFirstFileChunk.ExecuteNonQuery()

            ' Build the SQL UPDATE statement for consecutive blocks of max 8192 bytes in length
            Dim SQLAppendCommand As New System.Data.SqlClient.SqlCommand _
            ("UPDATE dbo.UploadedFiles SET FileData .WRITE (@Bytes, @Offset, @Length) WHERE FileName = @FileName", SQLConnection)
            SQLAppendCommand.Parameters.AddWithValue("@FileName", fileName)

            ' @Offset is the index at which @Bytes will be placed in the column.
            ' Then build parameter objects to each parameter to our WRITE statement
            Dim paramOffset As System.Data.SqlClient.SqlParameter
            paramOffset = SQLAppendCommand.Parameters.Add("@Offset", System.Data.SqlDbType.Int)

            ' @Length is the number of bytes to change in the @Offset
            Dim paramLength As System.Data.SqlClient.SqlParameter
            paramLength = SQLAppendCommand.Parameters.Add("@Length", System.Data.SqlDbType.Int)

            ' @Bytes is a variable for @Length bytes of data from the current blob.
            Dim paramBytes As System.Data.SqlClient.SqlParameter
            paramBytes = SQLAppendCommand.Parameters.Add("@Bytes", System.Data.SqlDbType.VarBinary, blockSize)

            ' Wrap a BinaryReader around the stream
            br = New BinaryReader(fileStream)

            ' Start Offset
            Dim nStartOffset As Integer = 0

            paramOffset.Value = nStartOffset
            paramLength.Value = blockSize

            ' We read the fileStream to end, sending the chunks to SQL Server
            While br.BaseStream.Length > nStartOffset

                Dim RemainingBytes As Long = br.BaseStream.Length - nStartOffset

                If RemainingBytes >= blockSize Then
                    ' The blob has not yet been completely read in.
                    ' Read the next 8192 bytes from the stream into the buffer.
                    paramBytes.Value = br.ReadBytes(blockSize)
                Else
                    ' There is only less than chunk-size left to be
                    ' read from the data stream.  Thus collect the remaining volume from the stream and read
                    ' into buffer, and set the paramLength.Value to the number of actual bytes remaining
                    paramBytes.Value = br.ReadBytes(CInt(RemainingBytes))
                    paramLength.Value = br.BaseStream.Length - nStartOffset
                End If

                ' UPDATE field in a Microsoft SQL Server 2005 data base using WRITE statement
                SQLAppendCommand.ExecuteNonQuery()

                ' Increase start position in bytes with block size value
                nStartOffset += blockSize
                paramOffset.Value = nStartOffset
            End While

            ' Close reader and streams
            br.Close()
            fileStream.Close()

            ' Close SQL connection
            SQLConnection.Close()

            bSuccess = True
        Catch ex As System.Data.SqlClient.SqlException
            lblSQLReadWriteError.Text = ex.Message
        Finally
            If br IsNot Nothing Then
                br.Close()
            End If
            If fileStream IsNot Nothing Then
                fileStream.Close()
            End If
            If SQLConnection IsNot Nothing Then
                SQLConnection.Close()
            End If
        End Try

        Return bSuccess
    End Function
End Class
End Namespace
