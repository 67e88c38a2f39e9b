''' <summary>
''' Runs Copy end to end on real files in a temporary folder that belongs to one test instance. Each
''' test writes a source, and sometimes a destination, then runs one copy and checks the
''' destination's bytes, times or attributes. RunCopy, or a test's own event wait, blocks until Copy
''' raises Completed or Failed. The cases cover a fresh copy into folders that do not exist yet and
''' resuming a shorter destination whose times match the source. They also cover replacing a
''' destination that differs in size or time, when Completed fires compared with setting the times,
''' and whether ReadOnly is carried over.
''' </summary>
Public Class CopyTests
    Implements IDisposable

    ''' <summary>
    ''' The Guid is new for each instance, and xUnit builds one instance per test, so tests never
    ''' share a folder.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "fc_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Flags are reset to Normal first, because a copy with AllowWriteAttributes can leave a
        ' read-only destination, and a recursive Directory.Delete can fail on read-only files.
        For Each f In Directory.GetFiles(dir, "*", SearchOption.AllDirectories)
            File.SetAttributes(f, FileAttributes.Normal)
        Next
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Seeding Random makes the content repeatable. With n = 0, Dim b(-1) gives an empty array,
    ''' which the size-0 case relies on.
    ''' </summary>
    Private Shared Function Bytes(n As Integer, seed As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim r As New Random(seed)
        r.NextBytes(b)
        Return b
    End Function

    ''' <summary>Runs one copy through FileCopy.Copy and waits for Completed or Failed.</summary>
    Private Shared Function RunCopy(src As String, dst As String, Optional attrs As Boolean = False) As Boolean
        ' The test thread blocks on this event until a handler sets it. ok stays False when only
        ' Failed fires.
        Dim done As New Threading.ManualResetEvent(False)
        Dim ok As Boolean = False
        Dim c As New Copy(New FileInfo(src), New FileInfo(dst), False)
        c.AllowWriteAttributes = attrs
        AddHandler c.Completed, Sub(s, a, b)
                                    ok = True
                                    done.Set()
                                End Sub
        AddHandler c.Failed, Sub(s, a, b) done.Set()
        c.StartNow()
        ' The 30-second bound turns a hang into a failed assertion instead of a stalled run.
        Assert.True(done.WaitOne(30000), "no Completed/Failed event")
        Return ok
    End Function

    <Theory>
    <InlineData(0)>
    <InlineData(1500)>
    <InlineData(10000)>
    <InlineData(2000000)>
    Public Sub NewFile_IsCopiedIntoMissingFolder(size As Integer)
        Dim src = Path.Combine(dir, "src.bin")
        ' Two folder levels are missing, so the copy has to create out and sub itself.
        Dim dst = Path.Combine(dir, "out", "sub", "dst.bin")
        ' Size doubles as the seed, so each case gets different content.
        Dim data = Bytes(size, size)
        File.WriteAllBytes(src, data)
        Assert.True(RunCopy(src, dst))
        Assert.Equal(data, File.ReadAllBytes(dst))
        ' A difference under 1 ms shows the source's last-write time was carried onto the
        ' destination.
        Assert.True(Math.Abs((File.GetLastWriteTimeUtc(src) - File.GetLastWriteTimeUtc(dst)).TotalMilliseconds) < 1)
    End Sub

    ' Offset puts both files that far past 0 (sparse), so a destination past 2 GB resumes too.
    <Theory>
    <InlineData(0L)>
    <InlineData(2500000000L)>
    Public Sub SameTimesShorterDestination_Resumes(offset As Long)
        Dim src = Path.Combine(dir, "src.bin")
        Dim dst = Path.Combine(dir, "dst.bin")
        Dim data = Bytes(10000, 2)
        Dim part(2999) As Byte ' zeros: shows the existing prefix is kept, not copied again
        For Each f In {src, dst}
            Using fs As New FileStream(f, FileMode.Create)
                ' Both files are extended to offset and written from there, so the source ends at
                ' offset + 10000 and the destination at offset + 3000.
                fs.SetLength(offset)
                fs.Seek(offset, SeekOrigin.Begin)
                If f = src Then fs.Write(data, 0, data.Length) Else fs.Write(part, 0, part.Length)
            End Using
        Next
        ' Whole seconds: the file system keeps them exactly, and the copier compares ticks.
        Dim t As New Date(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        For Each f In {src, dst}
            File.SetCreationTimeUtc(f, t)
            File.SetLastWriteTimeUtc(f, t)
        Next
        ' Equal creation and write times plus a shorter destination make the copier continue from
        ' the destination's end.
        Assert.True(RunCopy(src, dst))
        Dim result(9999) As Byte
        Using fs As New FileStream(dst, FileMode.Open, FileAccess.Read)
            ' A length of offset + 10000 shows that only the missing 7000 bytes were appended.
            Assert.Equal(offset + 10000, fs.Length)
            fs.Seek(offset, SeekOrigin.Begin)
            fs.Read(result, 0, result.Length)
        End Using
        ' These bytes stay zero although the source holds random data there, so they were not
        ' rewritten.
        Assert.Equal(part, result.Take(3000).ToArray())
        Assert.Equal(data.Skip(3000).ToArray(), result.Skip(3000).ToArray())
    End Sub

    ''' <summary>
    ''' Each destination differs from the 10000-byte source in size (3000 or 20000) and is a day
    ''' newer or older, so it is replaced and not resumed.
    ''' </summary>
    <Theory>
    <InlineData(3000, 1)>
    <InlineData(3000, -1)>
    <InlineData(20000, 1)>
    Public Sub OtherDestination_IsReplaced(dstSize As Integer, daysNewer As Integer)
        Dim src = Path.Combine(dir, "src.bin")
        Dim dst = Path.Combine(dir, "dst.bin")
        Dim data = Bytes(10000, 3)
        File.WriteAllBytes(src, data)
        File.WriteAllBytes(dst, Bytes(dstSize, 4))
        ' AddDays(-1) makes the destination older and AddDays(1) newer; neither matches the source
        ' time.
        File.SetLastWriteTimeUtc(dst, File.GetLastWriteTimeUtc(src).AddDays(daysNewer))
        Assert.True(RunCopy(src, dst))
        Assert.Equal(data, File.ReadAllBytes(dst))
    End Sub

    <Fact>
    Public Sub Completed_IsRaisedAfterTheTimesAreSet()
        Dim src = Path.Combine(dir, "src.bin")
        Dim dst = Path.Combine(dir, "dst.bin")
        File.WriteAllBytes(src, Bytes(10000, 6))
        Dim t As New Date(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        File.SetLastWriteTimeUtc(src, t)
        ' seen is written inside the handler and read only after done is set, so WaitOne orders
        ' the two accesses.
        Dim seen As Date
        Dim done As New Threading.ManualResetEvent(False)
        Dim c As New Copy(New FileInfo(src), New FileInfo(dst), False)
        AddHandler c.Completed, Sub(s, a, b)
                                    seen = File.GetLastWriteTimeUtc(dst) ' read while the event runs
                                    done.Set()
                                End Sub
        c.StartNow()
        Assert.True(done.WaitOne(30000), "no Completed event")
        ' Had the times been set after Completed, seen would hold the copy's own write time
        ' instead of t.
        Assert.Equal(t, seen)
    End Sub

    ''' <summary>
    ''' With AllowWriteAttributes True the source's ReadOnly flag reaches the destination; with
    ''' False the destination stays writable.
    ''' </summary>
    <Theory>
    <InlineData(True, True)>
    <InlineData(False, False)>
    Public Sub ReadOnlySource_AttributesFollowAllowWriteAttributes(allow As Boolean, expectReadOnly As Boolean)
        Dim src = Path.Combine(dir, "src.bin")
        Dim dst = Path.Combine(dir, "dst.bin")
        File.WriteAllBytes(src, Bytes(5000, 5))
        ' SetAttributes replaces every flag, so the source carries exactly ReadOnly.
        File.SetAttributes(src, FileAttributes.ReadOnly)
        Assert.True(RunCopy(src, dst, allow))
        ' The And mask ignores other flags, such as Archive, that the file system may add.
        Assert.Equal(expectReadOnly, (File.GetAttributes(dst) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly)
    End Sub
End Class
