Imports System
Imports System.IO
Imports System.Reflection
Imports System.Collections
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.Threading
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Web

Imports SydaRex
Imports SydaRex.S3.SharedModule

Public Class EncryptDecrypt

  'Pubic Events
  Public Event StateChangedEvent()
  Public Event ProgressChangedEvent()

  'Private Variables
  Private KeepGoing As Boolean
  Private InternalState As Int32 = 0
  Private InternalBytesProcessed As Int64 = 0
  Private InternalBytesTotal As Int64 = 0
  Private InternalErrorNumber As Int32 = 0
  Private InternalErrorDescription As String = ""
  Private InternalLogData As String = ""
  Private InternalAllowWin32 As Boolean = True
  Private MyFileSystemCaller As New FileSystemCaller(InternalAllowWin32)

  'Public Properties
  Public ReadOnly Property Version As String
    Get
      Dim ReflectionAssembly As [Assembly] = [Assembly].GetExecutingAssembly()
      Dim AssemblyInstance As AssemblyName = ReflectionAssembly.GetName()
      Return AssemblyInstance.Version.Major & "." & AssemblyInstance.Version.Minor & "." & AssemblyInstance.Version.Build
    End Get
  End Property
  Public ReadOnly Property State As Int32
    Get
      Return InternalState
    End Get
  End Property
  Public ReadOnly Property BytesProcessed As Int64
    Get
      Return InternalBytesProcessed
    End Get
  End Property
  Public ReadOnly Property BytesTotal As Int64
    Get
      Return InternalBytesTotal
    End Get
  End Property
  Public ReadOnly Property ErrorNumber As Int32
    Get
      Return InternalErrorNumber
    End Get
  End Property
  Public ReadOnly Property ErrorDescription As String
    Get
      Return InternalErrorDescription
    End Get
  End Property
  Public ReadOnly Property LogData As String
    Get
      Return InternalLogData
    End Get
  End Property
  Public Property AllowWin32 As Boolean
    Get
      Return InternalAllowWin32
    End Get
    Set
      InternalAllowWin32 = value
      MyFileSystemCaller = New FileSystemCaller(InternalAllowWin32)
    End Set
  End Property

  'Public Methods
  Public Sub New()
  End Sub

  'Create the initialization vector
  Public Function CreateInitializationVector() As String
    Dim asa As SymmetricAlgorithm = SymmetricAlgorithm.Create("TripleDES")
    asa.GenerateIV()
    Return Convert.ToBase64String(asa.IV)
  End Function

  'Create a new secret key
  Public Function CreateSecretKey() As String
    Dim asa As SymmetricAlgorithm = SymmetricAlgorithm.Create("TripleDES")
    asa.GenerateKey()
    Return Convert.ToBase64String(asa.Key)
  End Function

  'Encrypt a file
  <SecurityCritical> _
  Public Function EncryptTripleDESFromFile(SourceFileName As String, DestinationFileName As String, SecretKey As String, InitializationVector As String) As Boolean
    'This function calls EncryptDecryptTripleDESFromFile()
    'This function returns whether the file was properly encypted
    '.....Main code uses this to prevent the progress dialog from being displayed

    'See if an operation is in progress
    If InternalState <> 0 Then
      Throw New Exception(MethodBase.GetCurrentMethod.ReflectedType.Name & "." & MethodBase.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State.ToString)
    End If

    'Initialize
    KeepGoing = True
    InternalBytesProcessed = 0
    InternalBytesTotal = 0
    InternalErrorNumber = 0
    InternalErrorDescription = ""
    InternalLogData = ""

    'Log the request
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & MethodBase.GetCurrentMethod.Name & " starting   SourceFileName=" & SourceFileName & "   DestinationFileName=" & DestinationFileName & "   SecretKey=*****" & "   InitializationVector=" & InitializationVector & vbCrLf
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

    'Call the shared function
    Dim ekrResponse As Boolean = EncryptDecryptTripleDESFromFile(SourceFileName, DestinationFileName, SecretKey, InitializationVector, True)

    'Update the state
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & MethodBase.GetCurrentMethod.Name & " complete   Response=" & ekrResponse & vbCrLf

    'Return the response
    Return ekrResponse
    '---------------------------------------------------------------------------

  End Function

  'Decrypt a file
  <SecurityCritical> _
  Public Function DecryptTripleDESFromFile(SourceFileName As String, DestinationFileName As String, SecretKey As String, InitializationVector As String) As Boolean
    'This function calls EncryptDecryptTripleDESFromFile()
    'This function returns whether the file was properly decypted
    '.....Main code uses this to prevent the progress dialog from being displayed

    'See if an operation is in progress
    If InternalState <> 0 Then
      Throw New Exception(MethodBase.GetCurrentMethod.ReflectedType.Name & "." & MethodBase.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State.ToString)
    End If

    'Initialize
    KeepGoing = True
    InternalBytesProcessed = 0
    InternalBytesTotal = 0
    InternalErrorNumber = 0
    InternalErrorDescription = ""
    InternalLogData = ""

    'Log the request
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & MethodBase.GetCurrentMethod.Name & " starting   SourceFileName=" & SourceFileName & "   DestinationFileName=" & DestinationFileName & "   SecretKey=*****" & "   InitializationVector=" & InitializationVector & vbCrLf
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

    'Call the shared function
    Dim ekrResponse As Boolean = EncryptDecryptTripleDESFromFile(SourceFileName, DestinationFileName, SecretKey, InitializationVector, False)

    'Update the state
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & MethodBase.GetCurrentMethod.Name & " complete   Response=" & ekrResponse & vbCrLf

    'Return the response
    Return ekrResponse
    '---------------------------------------------------------------------------

  End Function

  'Encrypt or decrypt a file
  <SecurityCritical> _
  Private Function EncryptDecryptTripleDESFromFile(SourceFileName As String, DestinationFileName As String, SecretKey As String, InitializationVector As String, ShouldEncrypt As Boolean) As Boolean
    'This function can be used to EncryptFromFile or DecryptFromFile
    'This function returns whether the file was properly encypted/decrypted
    '.....Main code uses this to prevent the progress dialog from being displayed

    Dim Response As Boolean = True

    Dim SourceFile As FileStream = Nothing
    Dim DestinationFile As FileStream = Nothing
    Dim EncryptStreamWriter As CryptoStream = Nothing
    Dim Buffer() As Byte
    Dim BytesToWrite As Int32
    Dim BytesWritten As Int64
    Dim BytesTotal As Int64
    Dim TripleDESProvider As SymmetricAlgorithm
    Dim TripleDESEncryptor As ICryptoTransform
    Dim LocalLogData As ArrayList

    'Update the state
    InternalState = 1
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
    RaiseEvent StateChangedEvent()

    'Open the source file
    Try
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the file   SourceFileName=" & SourceFileName & vbCrLf
      SourceFile = MyFileSystemCaller.FileOpenRead(SourceFileName)

    Catch ex As Exception
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error opening the file   Message=" & ex.Message & vbCrLf
      InternalErrorNumber = 1007
      InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
      Response = False
      GoTo CloseFiles
    End Try

    'Open the destination file
    Try
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Opening the file   DestinationFileName=" & DestinationFileName & vbCrLf
      DestinationFile = MyFileSystemCaller.FileOpen(DestinationFileName, FileMode.CreateNew, FileAccess.Write, FileShare.Write)

    Catch ex As Exception
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error opening the file   Message=" & ex.Message & vbCrLf
      InternalErrorNumber = 1007
      InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
      Response = False
      GoTo CloseFiles
    End Try

    'Get other variables
    ReDim Buffer(262143)
    BytesWritten = 0
    BytesTotal = SourceFile.Length
    TripleDESProvider = SymmetricAlgorithm.Create("TripleDES")
    Try
      TripleDESProvider.Key = Convert.FromBase64String(SecretKey)
      TripleDESProvider.IV = Convert.FromBase64String(InitializationVector)
    Catch ex As Exception
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error reading the key or initialization vector   Message=" & ex.Message & vbCrLf
      InternalErrorNumber = 1009
      InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
      Response = False
      GoTo CloseFiles
    End Try
    TripleDESEncryptor = TripleDESProvider.CreateEncryptor()

    'Initialize the bytes total
    InternalBytesTotal = BytesTotal
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   BytesTotal=" & InternalBytesTotal & vbCrLf

    'Get the encrypt stream writer
    If ShouldEncrypt Then
      EncryptStreamWriter = New CryptoStream(DestinationFile, TripleDESEncryptor, CryptoStreamMode.Write)
    Else
      EncryptStreamWriter = New CryptoStream(DestinationFile, TripleDESProvider.CreateDecryptor(), CryptoStreamMode.Write)
    End If

    'Read from the source file and encrypt to the destination file
    LocalLogData = New ArrayList
    While BytesWritten < BytesTotal

      'See if the user wants to cancel the process
      If Not KeepGoing Then

        'Close the files and delete the destination file
        If Not IsNothing(DestinationFile) Then
          DestinationFile.Close()
        End If
        If MyFileSystemCaller.FileExists(DestinationFileName) Then
          MyFileSystemCaller.FileDelete(DestinationFileName)
        End If

        'Add the log data
        For Each LogEvent In LocalLogData
          InternalLogData &= LogEvent & vbCrLf
        Next

        'Set the state
        Response = False
        InternalErrorNumber = 1008
        InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
        GoTo CloseFiles
      End If

      'Encrypt the data
      Try
        BytesToWrite = SourceFile.Read(Buffer, 0, Buffer.Length - 1)
        EncryptStreamWriter.Write(Buffer, 0, BytesToWrite)
      Catch ex As Exception
        InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error processing the file   Message=" & ex.Message & vbCrLf
        InternalErrorNumber = 1009
        InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
        Response = False
        GoTo CloseFiles
      End Try
      BytesWritten = BytesWritten + BytesToWrite
      InternalBytesProcessed = BytesWritten

      'Raise the event
      RaiseEvent ProgressChangedEvent()
      LocalLogData.Add(Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent   BytesProcessed=" & InternalBytesProcessed)

      'Prevent the log from growing too large
      If LocalLogData.Count = 31 Then
        LocalLogData.Item(10) = "... The log data was truncated.  Only the first 10 and last 20 events were logged.  Monitor the ProgressChangedEvent for all values."
      ElseIf LocalLogData.Count > 31 Then
        LocalLogData.RemoveAt(11)
      End If

    End While

    'Add the log data
    For Each LogEvent In LocalLogData
      InternalLogData &= LogEvent & vbCrLf
    Next

CloseFiles:
    'Close the files
    Try
      EncryptStreamWriter.Close()
    Catch ex As Exception
      'the last block is written, and its padding checked, on close
      If Response Then
        InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error processing the file   Message=" & ex.Message & vbCrLf
        InternalErrorNumber = 1009
        InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
        Response = False
      End If
    End Try
    Try
      SourceFile.Close()
    Catch
    End Try
    Try
      DestinationFile.Close()
    Catch
    End Try

    'Update the state
    InternalState = 0
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
    RaiseEvent StateChangedEvent()

    'Return the response
    Return Response
    '---------------------------------------------------------------------------

  End Function

  'Abort the in-progress request
  Public Sub Abort()

    'Log the entry
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Aborting the request" & vbCrLf

    'Set the cancel flag
    KeepGoing = False

  End Sub

  'Encrypt a string
  Public Function EncryptTripleDESFromString(ClearString As String, SecretKey As String, InitializationVector As String) As String
    'This function returns an empty string if the string was not properly encrypted

    'See if an operation is in progress
    If InternalState <> 0 Then
      Throw New Exception(MethodBase.GetCurrentMethod.ReflectedType.Name & "." & MethodBase.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State.ToString)
    End If

    'Initialize
    KeepGoing = True
    InternalBytesProcessed = 0
    InternalBytesTotal = 0
    InternalErrorNumber = 0
    InternalErrorDescription = ""
    InternalLogData = ""

    'Log the request
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & MethodBase.GetCurrentMethod.Name & " starting   ClearString=*****" & "   SecretKey=*****" & "   InitializationVector=" & InitializationVector & vbCrLf
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

    'Prepare the return string
    Dim ETSResponse As String = ""

    'Update the state
    InternalState = 1
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
    RaiseEvent StateChangedEvent()
    InternalBytesTotal = Len(ClearString)

    'Create the encryption stream
    Try
      Dim EncryptionKey As SymmetricAlgorithm = SymmetricAlgorithm.Create("TripleDES")
      EncryptionKey.Key = Convert.FromBase64String(SecretKey)
      EncryptionKey.IV = Convert.FromBase64String(InitializationVector)
      Dim Bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(ClearString)

      Dim MemoryStream As New MemoryStream
      Dim Encryptor As ICryptoTransform = EncryptionKey.CreateEncryptor

      Dim CryptoStreamEncrypt As New CryptoStream(MemoryStream, Encryptor, CryptoStreamMode.Write)
      CryptoStreamEncrypt.Write(Bytes, 0, Bytes.Length)
      CryptoStreamEncrypt.FlushFinalBlock()

      ETSResponse = Convert.ToBase64String(MemoryStream.ToArray)

      'Update the state
      InternalBytesProcessed = Len(ClearString)
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent   BytesProcessed=" & InternalBytesProcessed
      RaiseEvent ProgressChangedEvent()

    Catch ex As Exception
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error during encryption   Message=" & ex.Message & vbCrLf
      InternalErrorNumber = 1151
      InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
      ETSResponse = ""
    End Try

    'Update the state
    InternalState = 0
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
    RaiseEvent StateChangedEvent()

    'Update the state
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & MethodBase.GetCurrentMethod.Name & " complete   Response=" & ETSResponse & vbCrLf

    'Return the response
    Return ETSResponse
    '---------------------------------------------------------------------------

  End Function

  'Decrypt a string
  Public Function DecryptTripleDESFromString(EncryptedString As String, SecretKey As String, InitializationVector As String) As String
    'This function returns an empty string if the data was not properly decrypted

    'See if an operation is in progress
    If InternalState <> 0 Then
      Throw New Exception(MethodBase.GetCurrentMethod.ReflectedType.Name & "." & MethodBase.GetCurrentMethod.Name & "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State.ToString)
    End If

    'Initialize
    KeepGoing = True
    InternalBytesProcessed = 0
    InternalBytesTotal = 0
    InternalErrorNumber = 0
    InternalErrorDescription = ""
    InternalLogData = ""

    'Log the request
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & MethodBase.GetCurrentMethod.Name & " starting   EncryptedString=" & EncryptedString & "   SecretKey=*****" & "   InitializationVector=" & InitializationVector & vbCrLf
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Version & vbCrLf

    'Prepare the return string
    Dim DTSResponse As String = ""

    'Update the state
    InternalState = 1
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
    RaiseEvent StateChangedEvent()
    InternalBytesTotal = Len(EncryptedString)

    'Create the decryption stream
    Try
      Dim EncryptionKey As SymmetricAlgorithm = SymmetricAlgorithm.Create("TripleDES")
      EncryptionKey.Key = Convert.FromBase64String(SecretKey)
      EncryptionKey.IV = Convert.FromBase64String(InitializationVector)

      Dim StringStream As New MemoryStream

      StringStream.Write(Convert.FromBase64String(EncryptedString), 0, Convert.FromBase64String(EncryptedString).Length)
      StringStream.Position = 0

      Dim CryptoStreamDecrypt As New CryptoStream(StringStream, EncryptionKey.CreateDecryptor, CryptoStreamMode.Read)

      'Read the data and convert the decrypted data in a string
      Dim DecryptedStream As New MemoryStream
      Dim DecryptedBuffer(2048) As Byte
      Dim DecryptedBytes As Int32 = CryptoStreamDecrypt.Read(DecryptedBuffer, 0, DecryptedBuffer.Length)
      While DecryptedBytes > 0
        DecryptedStream.Write(DecryptedBuffer, 0, DecryptedBytes)
        DecryptedBytes = CryptoStreamDecrypt.Read(DecryptedBuffer, 0, DecryptedBuffer.Length)
      End While
      DTSResponse = System.Text.Encoding.UTF8.GetString(DecryptedStream.ToArray)

      'Update the state
      InternalBytesProcessed = Len(EncryptedString)
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent   BytesProcessed=" & InternalBytesProcessed
      RaiseEvent ProgressChangedEvent()

    Catch ex As Exception
      InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Error during decryption   Message=" & ex.Message & vbCrLf
      InternalErrorNumber = 1161
      InternalErrorDescription = SharedModule.GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
      DTSResponse = ""
    End Try

    'Update the state
    InternalState = 0
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent   State=" & InternalState & vbCrLf
    RaiseEvent StateChangedEvent()

    'Update the state
    InternalLogData &= Format(Now, "yyyy-MM-dd HH:mm:ss:ff") & "   " & MethodBase.GetCurrentMethod.Name & " complete   Response=*****" & vbCrLf

    'Return the response
    Return DTSResponse
    '---------------------------------------------------------------------------

  End Function

End Class
