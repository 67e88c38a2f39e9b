' Wraps one bitmap with its id, title, size, pixel format and an optional colour matrix, and
' controls access to the bitmap across threads with two manual-reset events. Callers wrap their
' work in Lock and Unlock (or LockWithGraphics and Unlock), which take and release the external
' gate. The image setter, DisposeImage, Clone and the matrix drawing take the internal gate around
' their own short steps. Each wait is limited by a shared timeout read once from a debug.ini
' beside the application. The same file can switch on stack-based recording of which caller last
' touched or locked the object. Equality compares ImageId alone, while Clone copies the metadata
' and optionally the pixels.
Imports System.Runtime.CompilerServices
Imports System.Drawing.Imaging
Imports System.Threading
Imports System.Text

Namespace TB.Projects.PluginManager
  ''' <summary>
  ''' Beinhaltet alle Daten, welche sich auf ein Bild beziehen.
  ''' </summary>
  Partial Public Class clsImageInfo
    Implements IDisposable

    ''' <summary>
    ''' Internal gate, created signalled so the first LockInternal passes at once; LockInternal
    ''' resets it and UnlockInternal sets it again.
    ''' </summary>
    Private _PauseFramesEventFromInternal As ManualResetEvent
    Private ReadOnly Property PauseFramesEventFromInternal As ManualResetEvent
      Get
        ' Created on first use, but only while the object is not disposed; after Dispose the
        ' getter returns Nothing.
        If _PauseFramesEventFromInternal Is Nothing AndAlso disposedValue = False Then _PauseFramesEventFromInternal = New ManualResetEvent(True)
        Return _PauseFramesEventFromInternal
      End Get
    End Property

    ''' <summary>
    ''' External gate used by the public Lock and Unlock; like the internal one it starts signalled.
    ''' </summary>
    Private _PauseFramesEventFromExternal As ManualResetEvent
    Private ReadOnly Property PauseFramesEventFromExternal As ManualResetEvent
      Get
        If _PauseFramesEventFromExternal Is Nothing AndAlso disposedValue = False Then
          ' Creating the gate for the first time also records the caller as an owner when owner
          ' detection is on.
          Call GetOwnerObjectExternal()
          _PauseFramesEventFromExternal = New ManualResetEvent(True)
        End If
        Return _PauseFramesEventFromExternal
      End Get
    End Property

    ''' <summary>
    ''' Shared by all instances; the constructor reads it as UTF-16 (Encoding.Unicode) lines of the
    ''' form Key=Value.
    ''' </summary>
    Public Shared fiDebugIni As New IO.FileInfo(MAINInterface.TB.SystemMain.modSystem.AppPath & "debug.ini")
    ''' <summary>
    ''' Upper bound for every gate wait; the constructor treats 3000 as meaning not yet configured
    ''' and replaces it with 3500 or with the ini value.
    ''' </summary>
    Public Shared _ImageInfoThreadErrorWaitTimeMs As Integer = 3000
    ''' <summary>
    ''' Set from the DetectOwner key; any value other than 0 turns on the stack walk in
    ''' GetOwnerObjectExternal and GetLockerObject.
    ''' </summary>
    Public Shared _DetectOwner As Integer = 0 '0 -> disabled, 1 -> enabled

    Private fMessageBoxInternal As MessageBoxInstance


    ''' <summary>
    ''' Lets only one thread at a time wait on and reset the internal gate in LockInternal.
    ''' </summary>
    Private ImageSizeSyncerObject As New Object

    ''' <summary>
    ''' Does the same for the external gate in Lock.
    ''' </summary>
    Private SyncLockReadWrite As New Object

    Private cLog As MAINInterface.TB.SystemMain.clsLog

    Public Shared Operator <>(ByVal O1 As clsImageInfo, ByVal O2 As clsImageInfo) As Boolean
      Return Not (O1 = O2)
    End Operator

    ''' <summary>
    ''' Two references are equal when both are Nothing or when their ImageId values match, so
    ''' distinct objects holding different bitmaps but the same id compare equal; &lt;&gt; is its
    ''' negation.
    ''' </summary>
    Public Shared Operator =(ByVal O1 As clsImageInfo, ByVal O2 As clsImageInfo) As Boolean
      If O1 Is Nothing And O2 Is Nothing Then
        Return True
      ElseIf O1 Is Nothing Then
        Return False
      ElseIf O2 Is Nothing Then
        Return False
      Else
        Return O1.ImageId = O2.ImageId
      End If
    End Operator

    ''' <summary>
    ''' Set from the first non-Nothing caller recorded with owner detection on, and kept from then
    ''' on.
    ''' </summary>
    Private _FirstOwner As Object = Nothing
    Public Property FirstOwner As Object
      Get
        Return _FirstOwner
      End Get
      Set(value As Object)
        _FirstOwner = value
      End Set
    End Property

    Private _CurrentOwner As Object
    Public Property CurrentOwner As Object
      Get
        Return _CurrentOwner
      End Get
      Set(value As Object)
        _CurrentOwner = value
      End Set
    End Property

    Private _PreviousOwner As Object
    Public Property PreviousOwner As Object
      Get
        Return _PreviousOwner
      End Get
      Set(value As Object)
        _PreviousOwner = value
      End Set
    End Property

    Private _DisposingOwner As Object
    Public Property DisposingOwner As Object
      Get
        Return _DisposingOwner
      End Get
      Set(value As Object)
        _DisposingOwner = value
      End Set
    End Property

    Private Sub GetOwnerObjectExternal()
      Call GetOwnerObjectExternal(False)
    End Sub

    ''' <summary>
    ''' NoOptimization keeps the JIT from optimising this method, so the stack walk it starts stays
    ''' as written. Nothing happens unless DetectOwner is enabled. When the log helper reports more
    ''' than two frames, the caller description at index 2 is taken. CurrentOwner is then shifted
    ''' into PreviousOwner, and with IsDisposingObject the caller is also stored as DisposingOwner.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoOptimization)>
    Private Sub GetOwnerObjectExternal(ByVal IsDisposingObject As Boolean)
      '***************************************************************
      'Folgender Code gehört nicht zur Funktionalität, sondern dient dazu, ein Auslöser des Objekts zu ermitteln.
      '***************************************************************
      If _DetectOwner = 0 Then Exit Sub

      If cLog Is Nothing Then cLog = New SystemMain.clsLog

      Dim lastcaller As Object = Nothing
      Dim st As StackTrace = Nothing
      Try
        If cLog.GetCalligMethodeCount(st) > 2 Then
          lastcaller = cLog.GetCallingMethodeString(2, st)
        End If
      Catch ex As Exception
        ' A failed stack walk only breaks into an attached debugger; lastcaller then stays
        ' Nothing, so CurrentOwner is cleared.
        If Debugger.IsAttached Then Debugger.Break()
      End Try
      If _FirstOwner Is Nothing And lastcaller IsNot Nothing Then _FirstOwner = lastcaller
      _PreviousOwner = _CurrentOwner
      _CurrentOwner = lastcaller
      If IsDisposingObject = True Then _DisposingOwner = lastcaller
    End Sub

    ''' <summary>
    ''' Same recording as GetOwnerObjectExternal, but only with a debugger attached. It also keeps
    ''' the stack trace and stores the caller as last locker or last unlocker depending on AsLock.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoOptimization)>
    Private Sub GetLockerObject(ByVal AsLock As Boolean)
      '***************************************************************
      'Folgender Code gehört nicht zur Funktionalität, sondern dient dazu, ein Auslöser des Objekts zu ermitteln.
      '***************************************************************
      If _DetectOwner = 0 Then Exit Sub
      If Not Debugger.IsAttached Then Exit Sub
      If cLog Is Nothing Then cLog = New SystemMain.clsLog
      Dim lastcaller As Object = Nothing
      Dim st As StackTrace = Nothing
      Try
        If cLog.GetCalligMethodeCount(st) > 2 Then
          lastcaller = cLog.GetCallingMethodeString(2, st)
        End If
      Catch ex As Exception
        If Debugger.IsAttached Then Debugger.Break()
      End Try

      _LastLockerStack = st
      If AsLock Then
        _LastLockerLockObject = lastcaller
      Else
        _LastLockerUnlockObject = lastcaller
      End If
      _PreviousOwner = _CurrentOwner
      _CurrentOwner = lastcaller
    End Sub

    ''' <summary>
    ''' Set to True whenever ImageAttributes or ImageMatrix is assigned, unless both the old and new
    ''' values are Nothing; this file has no code that sets it back to False.
    ''' </summary>
    Private _HasChanged As Boolean
    Public ReadOnly Property HasChanged As Boolean
      Get
        Return _HasChanged
      End Get
    End Property

    Private _ImageId As Integer
    Public Property ImageId() As Integer
      Get
        Return _ImageId
      End Get
      Set(ByVal value As Integer)
        If _ImageId = value Then Exit Property
        _ImageId = value
      End Set
    End Property

    Private _Title As String = ""
    Public Property Title() As String
      Get
        Return _Title
      End Get
      Set(ByVal value As String)
        If _Title = value Then Exit Property
        _Title = value
      End Set
    End Property

    Private _ImageAttributes As ImageAttributes
    Public Property ImageAttributes() As ImageAttributes
      Get
        Return _ImageAttributes
      End Get
      Set(ByVal value As ImageAttributes)
        ' Only nullness is compared: assigning Nothing over Nothing leaves HasChanged as it was,
        ' while assigning the same non-null value again still sets it.
        If _ImageAttributes IsNot Nothing Or value IsNot Nothing Then _HasChanged = True
        _ImageAttributes = value
      End Set
    End Property

    Private _ImageMatrix As ColorMatrix = Nothing
    Public Property ImageMatrix() As ColorMatrix
      Get
        Return _ImageMatrix
      End Get
      Set(ByVal value As ColorMatrix)
        If _ImageMatrix IsNot Nothing Or value IsNot Nothing Then _HasChanged = True
        _ImageMatrix = value
      End Set
    End Property

    Private _PixelFormat As PixelFormat
    Public Property PixelFormat As PixelFormat
      Get
        Return _PixelFormat
      End Get
      Set(value As PixelFormat)
        _PixelFormat = value
      End Set
    End Property

    ''' <summary>
    ''' Size.Empty means not yet known; the getter then copies the current ImageSize, so the first
    ''' read after an image arrives fixes the original size, and it retries while ImageSize is still
    ''' empty.
    ''' </summary>
    Private _OriginalImageSize As Size = Size.Empty
    Public Property OriginalImageSize As Size
      Get
        If _OriginalImageSize.IsEmpty Then _OriginalImageSize = ImageSize
        Return _OriginalImageSize
      End Get
      Set(value As Size)
        _OriginalImageSize = value
      End Set
    End Property

    Private _ImageSize As Size
    Public Property ImageSize() As Size
      Get
        Return _ImageSize
      End Get
      Set(ByVal value As Size)
        _ImageSize = value
      End Set
    End Property


    ''' <summary>
    ''' Read directly by the Graphics, cloning and drawing code in this class; the Image property
    ''' adds owner tracking on get and gate handling on set.
    ''' </summary>
    Public _Image As Bitmap
    Private _gr As Graphics
    ''' <summary>
    ''' Disposes the cached Graphics before the bitmap it draws on, then refreshes size and format
    ''' inside the internal gate.
    ''' </summary>
    Public Sub DisposeImage()
      GetOwnerObjectExternal()
      LockInternal()
      If _gr IsNot Nothing Then _gr.Dispose()
      _gr = Nothing
      If _Image IsNot Nothing Then _Image.Dispose()
      _Image = Nothing
      UpdateImageInfosWithoutSync()
      UnlockInternal()
      _PixelFormat = System.Drawing.Imaging.PixelFormat.Undefined
    End Sub
    Public Property Image() As Bitmap
      Get
        Call GetOwnerObjectExternal()
        Return _Image
      End Get
      Set(ByVal value As Bitmap)
        ' Assigning Nothing disposes the current bitmap and its Graphics.
        If value Is Nothing Then
          DisposeImage()
        Else
          Dim disposeold As Boolean = False
          LockInternal()
          ' The old bitmap is disposed only when the new value is not Equal to it; reassigning the
          ' same bitmap keeps it and its cached Graphics.
          If _Image IsNot Nothing AndAlso _Image.Equals(value) = False Then
            disposeold = True
          End If
          UnlockInternal()

          ' Disposal runs outside the gate because DisposeImage takes the internal gate itself;
          ' calling it while holding the gate would wait out the full timeout.
          If disposeold = True Then
            DisposeImage()
          End If

          LockInternal()
          _Image = value
          ' Cleared first, so that if reading the format fails in UpdateImageInfosWithoutSync the
          ' value stays Undefined instead of keeping the old bitmap's format.
          PixelFormat = System.Drawing.Imaging.PixelFormat.Undefined
          UpdateImageInfosWithoutSync()
          UnlockInternal()
        End If


        CheckEmptyImageWithSync()
      End Set
    End Property

    ''' <summary>
    ''' Copies size and pixel format from the bitmap; if reading them throws, the error is swallowed
    ''' and the previous values stay.
    ''' </summary>
    Private Sub UpdateImageInfosWithoutSync()
      If _Image IsNot Nothing Then
        Try
          ImageSize = _Image.Size
          PixelFormat = _Image.PixelFormat
        Catch ex As Exception

        End Try
      Else
        ImageSize = Size.Empty
        PixelFormat = System.Drawing.Imaging.PixelFormat.Undefined
      End If
    End Sub

    ''' <summary>
    ''' Only four formats are mapped; every other one, Undefined included, counts as 3 bytes, so
    ''' ToString reports a 16-bpp image as 24bpp.
    ''' </summary>
    Public ReadOnly Property BytesPerPixel As Integer
      Get
        Select Case PixelFormat
          Case System.Drawing.Imaging.PixelFormat.Format8bppIndexed : Return 1
          Case System.Drawing.Imaging.PixelFormat.Format24bppRgb : Return 3
          Case System.Drawing.Imaging.PixelFormat.Format32bppArgb : Return 4
          Case System.Drawing.Imaging.PixelFormat.Format32bppRgb : Return 4
          Case Else : Return 3
        End Select
      End Get
    End Property

    Public Event OnPaint(sender As clsImageInfo, e As PaintEventArgs)
    ''' <summary>
    ''' Raised by the private DrawImageWithMatrix when drawing through the colour matrix fails.
    ''' </summary>
    Public Event OnError(sender As clsImageInfo, ex As Exception)


    ''' <summary>
    ''' Holds "n/a" until GetLockerObject records a caller.
    ''' </summary>
    Private _LastLockerLockObject As Object = "n/a"
    Private _LastLockerStack As StackTrace
    Private _LastLockerUnlockObject As Object = "n/a"
    Private _LastLockerImageId As Integer


    ''' <summary>
    ''' Does nothing once disposed. It waits up to the shared timeout for the external gate, then
    ''' resets it whether or not the wait succeeded. A holder that never calls Unlock therefore
    ''' delays the next Lock by the timeout instead of blocking it forever. All exceptions are
    ''' swallowed; pair each call with Unlock.
    ''' </summary>
    Public Sub Lock()
      If disposedValue Then
        Exit Sub
      End If
      Try

        SyncLock SyncLockReadWrite
          PauseFramesEventFromExternal.WaitOne(_ImageInfoThreadErrorWaitTimeMs)
          PauseFramesEventFromExternal.Reset()
        End SyncLock
        _LastLockerImageId = _ImageId
        Call GetLockerObject(True)

      Catch ex As Exception

      End Try
    End Sub
    Private Sub UnlockInternal()
      PauseFramesEventFromInternal.Set()
    End Sub
    ''' <summary>
    ''' Same pattern as Lock on the internal gate: one waiter at a time, a bounded wait, then a
    ''' reset regardless of the wait's result.
    ''' </summary>
    Private Sub LockInternal()
      SyncLock ImageSizeSyncerObject
        PauseFramesEventFromInternal.WaitOne(_ImageInfoThreadErrorWaitTimeMs)
        PauseFramesEventFromInternal.Reset()
      End SyncLock
    End Sub

    ''' <summary>
    ''' Takes the external gate and returns the bitmap's cached Graphics, which stays owned by this
    ''' object and is disposed by DisposeImage; the caller must call Unlock when done.
    ''' </summary>
    Public Function LockWithGraphics() As Graphics
      Lock()
      Return CheckOrCreateGraphics()
    End Function

    ''' <summary>
    ''' Refreshes size and format from the bitmap before releasing, so a bitmap changed while locked
    ''' shows up in ImageSize and PixelFormat.
    ''' </summary>
    Public Sub Unlock()
      If disposedValue Then
        Exit Sub
      End If
      Call GetLockerObject(False)
      UpdateImageInfosWithoutSync()
      Try
        ' Checks the backing field so that an Unlock without a prior Lock does not create the
        ' event.
        If _PauseFramesEventFromExternal IsNot Nothing Then PauseFramesEventFromExternal.Set()
      Catch ex As Exception

      End Try
    End Sub

    Public Function Clone() As clsImageInfo
      Return Clone(False)
    End Function
    ''' <summary>
    ''' With OnlyData the copy gets metadata only; otherwise the bitmap is cloned too.
    ''' ImageAttributes is shared by reference, not copied.
    ''' </summary>
    Public Function Clone(ByVal OnlyData As Boolean) As clsImageInfo
      Call GetOwnerObjectExternal()
      Dim ClonedData As New clsImageInfo
      ClonedData.ImageId = ImageId
      ClonedData.OriginalImageSize = OriginalImageSize
      ClonedData.PixelFormat = PixelFormat
      ClonedData.ImageSize = ImageSize
      ClonedData.Title = Title
      If ImageMatrix IsNot Nothing Then
        ClonedData.ImageMatrix = New System.Drawing.Imaging.ColorMatrix
        ' ColorMatrix entries are copied through its properties whose names start with Matrix,
        ' found by reflection; an entry that fails to copy keeps the new matrix's default.
        For Each prop In ClonedData.ImageMatrix.GetType.GetProperties
          Try
            If prop.Name.StartsWith("Matrix") = True AndAlso prop.CanWrite = True And prop.CanRead = True Then
              prop.SetValue(ClonedData.ImageMatrix, prop.GetValue(ImageMatrix, Nothing), Nothing)
            End If
          Catch ex As Exception

          End Try
        Next
      End If
      ClonedData.ImageAttributes = ImageAttributes
      If OnlyData = False Then
        If _Image IsNot Nothing Then
          Dim tImage As Bitmap = Nothing

          LockInternal()
          Try
            If _Image IsNot Nothing Then
              Dim success As Boolean = False
              Dim i As Integer = 0
              ' Makes up to four Clone attempts (i from 0 to 3), yielding the thread between them.
              ' After the fourth failure i is 4, the source's image reference is dropped and
              ' tImage stays Nothing.
              Do Until success = True
                If i > 3 Then
                  System.Diagnostics.Debug.WriteLine("Main - Interface:clsImageInfo.vb:Error while cloning image. Trycount: " & i.ToString())
                  _Image = Nothing
                  Exit Do
                End If
                Try
                  tImage = DirectCast(_Image.Clone, Bitmap)
                  success = True
                Catch ex As Exception
                  i += 1
                  Threading.Thread.Sleep(0)
                End Try
              Loop
            End If
          Catch ex As Exception

          Finally

            UnlockInternal()
          End Try

          ' Assigned outside the gate; a Nothing tImage goes through the setter's Nothing branch
          ' on the clone.
          ClonedData.Image = tImage
        End If
      End If
      Return ClonedData
    End Function

    ''' <summary>
    ''' True when the matrix is Nothing or every Matrix entry is within 0.00001 of a new
    ''' ColorMatrix, which is the identity. Example: Matrix33 set to 0.5 differs from 1 by 0.5, so
    ''' the result is False.
    ''' </summary>
    Public Function IsImageMatrixEmpty() As Boolean
      If ImageMatrix Is Nothing Then Return True
      Dim myIsEmpty As Boolean = True
      Dim BlanckyMatrix As New System.Drawing.Imaging.ColorMatrix
      For Each prop In ImageMatrix.GetType.GetProperties
        Try
          If prop.Name.StartsWith("Matrix") = True AndAlso prop.CanWrite = True And prop.CanRead = True Then
            Dim BlanckyMatrixValue As Single = prop.GetValue(BlanckyMatrix, Nothing)
            Dim imaValue As Single = prop.GetValue(ImageMatrix, Nothing)
            If System.Math.Abs(BlanckyMatrixValue - imaValue) > 0.00001 Then
              myIsEmpty = False
              Exit For
            End If
          End If
        Catch ex As Exception

        End Try
      Next
      Return myIsEmpty
    End Function

    Private Function CheckOrCreateGraphics() As Graphics
      CheckEmptyImageWithSync()
      LockInternal()
      If _gr Is Nothing Then _gr = Graphics.FromImage(_Image)
      UnlockInternal()
      Return _gr
    End Function

    ''' <summary>
    ''' With an identity matrix, returns the bitmap itself or a clone; otherwise draws through the
    ''' matrix. If drawing fails, OnError is raised and Nothing is returned. With Cloned False the
    ''' result is the live bitmap owned by this object.
    ''' </summary>
    Public Function DrawImageWithMatrix(ByVal Cloned As Boolean) As Bitmap
      ' This check runs before the internal gate is taken.
      If _Image Is Nothing Then Return Nothing

      Dim ReturnImage As Bitmap = Nothing
      GetOwnerObjectExternal()
      LockInternal()

      If IsImageMatrixEmpty() = False Then
        DrawImageWithMatrix(ReturnImage, ImageMatrix, Cloned)
      Else
        If Cloned = True Then
          ReturnImage = DirectCast(_Image.Clone(), Bitmap)
        Else
          ReturnImage = _Image
        End If
      End If

      UnlockInternal()
      Return ReturnImage
    End Function

    ''' <summary>
    ''' With Cloned False the bitmap is drawn onto itself. On any failure a clone made here is
    ''' disposed, and the outer handler turns the error into OnError and False, leaving img
    ''' unchanged.
    ''' </summary>
    Private Function DrawImageWithMatrix(ByRef img As Image, ByVal cm As ColorMatrix, ByVal Cloned As Boolean) As Boolean
      Try
        Dim stp As New Stopwatch
        stp.Start()
        Dim AImg As Bitmap
        If Cloned = True Then
          AImg = DirectCast(_Image.Clone(), Bitmap)
        Else
          AImg = _Image
        End If
        Try
          Using Attributes As New ImageAttributes
            Dim r As New Rectangle(0, 0, AImg.Width, AImg.Height)
            Using gh As Graphics = Graphics.FromImage(AImg)
              ' Copies smoothing and interpolation from the cached Graphics, if LockWithGraphics
              ' has created one, so the matrix output follows the caller's settings.
              If _gr IsNot Nothing Then
                gh.SmoothingMode = _gr.SmoothingMode
                gh.InterpolationMode = _gr.InterpolationMode
              End If
              If cm IsNot Nothing Then
                Attributes.SetColorMatrix(cm)
              End If
              ' Draws the whole source onto a target rectangle of the same size, applying the
              ' colour matrix.
              gh.DrawImage(_Image, r, 0, 0, _Image.Width, _Image.Height, GraphicsUnit.Pixel, Attributes)
            End Using
          End Using
        Catch
          If Cloned = True Then AImg.Dispose()
          Throw
        End Try
        img = AImg
        stp.Stop()
        System.Diagnostics.Debug.WriteLine("Time for Matrix: " & stp.ElapsedMilliseconds.ToString("0.0") & "ms")
        Return True
      Catch ex As Exception
        RaiseEvent OnError(Me, ex)
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Example: "ID=5, Size= 640x480, 24bpp, MatrixEmpty= True, ", with owner parts appended only
    ''' when recorded; the bpp figure is BytesPerPixel times 8.
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim sb As New StringBuilder
      sb.Append("ID=" & ImageId.ToString() & ", ")
      If _Image Is Nothing Then
        sb.Append("Image= NOTHING, ")
      Else
        sb.Append("Size= " & ImageSize.Width.ToString() & "x" & ImageSize.Height.ToString() & ", ")
        sb.Append((BytesPerPixel * 8).ToString() & "bpp, ")
      End If
      sb.Append("MatrixEmpty= " & IsImageMatrixEmpty().ToString() & ", ")
      If _FirstOwner IsNot Nothing Then
        sb.Append("FirstOwner= " & _FirstOwner.ToString() & ", ")
      End If
      If _CurrentOwner IsNot Nothing Then
        sb.Append("CurrentOwner= " & _CurrentOwner.ToString() & ", ")
      End If
      Return sb.ToString()
    End Function




    ''' <summary>
    ''' The ini is read only while the shared timeout still holds 3000. The first instance changes
    ''' it to 3500 before reading, so later instances skip the file unless the ini itself sets 3000.
    ''' For example, "ImageInfoThreadErrorWaitTimeMs=5000" sets 5000. A value that fails
    ''' Integer.Parse silently ends the reading, keeping values already parsed.
    ''' </summary>
    Public Sub New()
      Try
        If _ImageInfoThreadErrorWaitTimeMs = 3000 Then
          _ImageInfoThreadErrorWaitTimeMs = 3500
          If fiDebugIni.Exists Then
            Dim contentOfDebugIni As String = My.Computer.FileSystem.ReadAllText(fiDebugIni.FullName, System.Text.Encoding.Unicode)
            ' Splitting on both CR and LF leaves empty entries between them, which the next check
            ' skips.
            Dim lines() As String = contentOfDebugIni.Split(vbNewLine.ToCharArray())
            For Each linei As String In lines
              If String.IsNullOrEmpty(linei) = True Then Continue For
              If linei.Contains("=") = False Then Continue For
              If linei.Split("="c)(0) = "ImageInfoThreadErrorWaitTimeMs" Then _ImageInfoThreadErrorWaitTimeMs = Integer.Parse(linei.Split("="c)(1))
              If linei.Split("="c)(0) = "DetectOwner" Then _DetectOwner = Integer.Parse(linei.Split("="c)(1))
            Next
          End If
        End If
      Catch ex As Exception

      End Try
    End Sub

    ''' <summary>
    ''' Valid only with an object, a bitmap and a recorded ImageSize of at least 2x2; for example,
    ''' 1x100 fails. Reading Image here also records the caller when owner detection is on.
    ''' </summary>
    Public Shared Function ImageIsValid(ByVal II As clsImageInfo) As Boolean
      Dim myreturn As Boolean = True
      If myreturn = True AndAlso II Is Nothing Then myreturn = False
      ' AndAlso stops before II is dereferenced when it is Nothing.
      If myreturn = True AndAlso II.Image Is Nothing Then myreturn = False
      If myreturn = True AndAlso II.ImageSize.Width < 2 Then myreturn = False
      If myreturn = True AndAlso II.ImageSize.Height < 2 Then myreturn = False
      Return myreturn
    End Function

    ''' <summary>
    ''' Writes the bitmap as BMP to a fixed path ending in the two-digit index, with no extension;
    ''' for example, 7 gives "C:\Test07". An existing file is replaced and errors are swallowed.
    ''' </summary>
    Public Sub SaveToDisk(ByVal IndexNumer As Integer)
      Dim fi As New IO.FileInfo("C:\Test" & IndexNumer.ToString("00"))
      Try
        If fi.Exists = True Then fi.Delete()
        Call _Image.Save(fi.FullName, System.Drawing.Imaging.ImageFormat.Bmp)
      Catch ex As Exception

      End Try
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' The image is disposed and both gates are closed only on the first call that comes from
    ''' Dispose(). Once disposedValue is set, the gate getters return Nothing and Lock and Unlock
    ''' return at once.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
        If disposing Then
          Call GetOwnerObjectExternal(True)
          If fMessageBoxInternal IsNot Nothing Then fMessageBoxInternal.Dispose()
          Call DisposeImage()
          If _PauseFramesEventFromExternal IsNot Nothing Then _PauseFramesEventFromExternal.Close()
          _PauseFramesEventFromExternal = Nothing
          If _PauseFramesEventFromInternal IsNot Nothing Then _PauseFramesEventFromInternal.Close()
          _PauseFramesEventFromInternal = Nothing
        End If
      End If

      disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Creates a form with one label on first use and reuses it for later messages; closing the
    ''' form clears the reference, so the next ShowMessage builds a new one.
    ''' </summary>
    Private Class MessageBoxInstance
      Implements IDisposable

      Public WithEvents frm As Form
      Private lbl As Label

      Public Sub ShowMessage(ByVal value As String)
        If frm Is Nothing Then
          frm = New Form
          lbl = New Label
          frm.Controls.Add(lbl)
        End If
        lbl.Text = value
        frm.Show()
      End Sub

      Private Sub frm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles frm.FormClosing
        ' Clearing the reference here also makes Dispose skip a form that has already been closed.
        frm = Nothing
      End Sub

      Private disposedValue As Boolean
      Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
          If disposing Then
            If frm IsNot Nothing Then
              frm.Dispose()
              frm = Nothing
            End If
          End If
        End If
        disposedValue = True
      End Sub

      Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
      End Sub
    End Class
  End Class
End Namespace
