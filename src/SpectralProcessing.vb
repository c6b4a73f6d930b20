' Computes averaged power spectra from blocks of interleaved I/Q samples, given either as 16-bit
' integers packed in bytes or as doubles, using per-slot FFTW plans. The constructor gives each of
' threadcount slots pinned input and output buffers with a forward plan bound to them; when k
' exceeds 1, each slot also gets a ring of k frames and its own copy of the filter taps. run gives
' a block to the next slot in round-robin order, queues process on the thread pool, and returns
' the result array of the following slot once it finishes, so results lag submissions. EnqueueWork
' is a separate single-worker queue for frameinfo records that the caller builds. close destroys
' the plans and unpins the buffers, so it must come after all work.
Imports FFTWSharp
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent

Public Class SpectralProcessing
    Public bytespersample As Integer = 4
    Public N As Integer = 256
    Public k As Integer = 1
    Public threadcount As Integer
    Public corecount As Integer
    ''' <summary>
    ''' Holds k rows of N taps as scaled by LoadFilterTaps; the constructor copies them into taps so
    ''' each slot has its own rows.
    ''' </summary>
    Private filtertaps As Double()()
    Private currentthread As Integer
    Private _bufloc() As Double
    Private buf2 As Short()()
    ''' <summary>
    ''' Per slot, a ring of k frames, each holding 2N interleaved I/Q doubles.
    ''' </summary>
    Private buf3 As Double()()()
    Private buf4 As Double()()
    Private buf5 As Double()()
    Private taps As Double()()()
    ''' <summary>
    ''' Each plan stores the raw addresses of buf4 and buf5, so those arrays stay pinned until close
    ''' frees these handles.
    ''' </summary>
    Private fftwhin() As GCHandle
    Private fftwhout() As GCHandle
    Private fftwplan() As IntPtr
    Public filterpath As String = ""
    Public Structure frameinfo
        Public corecount As Integer
        Public buf1a() As Byte
        Public buf1b() As Double
        Public buf2 As Short()
        Public buf3 As Double()()
        Public buf4 As Double()
        Public buf5 As Double()
        Public buf6 As Double()
        Public taps As Double()()
        Public fftwplan As IntPtr
        Public timelimit As Double
    End Structure
    Private integrationtime As Double
    Private info() As frameinfo
    ''' <summary>
    ''' Each event is set while its slot is idle and starts set. slotSubmitted stays True after a
    ''' slot's first use, so later waits on an idle slot return at once.
    ''' </summary>
    Private slotDone() As ManualResetEventSlim
    Private slotSubmitted() As Boolean
    Public pollinterval As Integer = 20
    Public WindowFlag As Boolean = False
    Private win As WindowFunctions
    ''' <summary>
    ''' _q and _workerRunning serve only EnqueueWork and WorkerLoop. The flag is 1 while a
    ''' WorkerLoop is scheduled or running.
    ''' </summary>
    Private ReadOnly _q As New ConcurrentQueue(Of Object)
    Private _workerRunning As Integer = 0
    ''' <summary>
    ''' Blocks until the slot that the next run call will reuse has finished, so its buffers and
    ''' result can be touched.
    ''' </summary>
    Public Sub WaitForCurrentSlot()
        Dim idx As Integer = currentthread
        If slotSubmitted IsNot Nothing AndAlso slotSubmitted(idx) Then slotDone(idx).Wait()
    End Sub
    Public Sub New(Nin As Integer, threadcountin As Integer, inttime As Double, Optional kin As Integer = 1, Optional bps As Integer = 4, Optional ByVal tapspath As String = Nothing)
        Dim i As Integer
        Dim s As String
        N = Nin
        threadcount = threadcountin
        k = kin
        bytespersample = bps
        integrationtime = inttime
        If k > 1 Then
            ' The taps file name packs N in six digits and k in two. For example, N=1024 and k=4
            ' give LPF00102404.fcf.
            If N > 2048 Then Throw New ArgumentException(sprintf("%s.New - Fourier frame %d is too large.", Me.GetType.Name, N))
            s = sprintf("LPF%06d%02d.fcf", N, k)
            If tapspath IsNot Nothing Then
                s = My.Computer.FileSystem.CombinePath(tapspath, s)
            End If
            filtertaps = LoadFilterTaps(s, k, N)
        End If
        Dim bl As Integer
        ReDim buf2(threadcount - 1)
        ReDim buf3(threadcount - 1)
        For i = 0 To threadcount - 1
            ReDim buf3(i)(k - 1)
        Next
        ReDim buf4(threadcount - 1)
        ReDim buf5(threadcount - 1)
        ReDim taps(threadcount - 1)
        For i = 0 To threadcount - 1
            ReDim taps(i)(k - 1)
        Next
        ReDim fftwhin(threadcount - 1)
        ReDim fftwhout(threadcount - 1)
        ReDim fftwplan(threadcount - 1)
        ReDim info(threadcount - 1)
        ReDim slotDone(threadcount - 1)
        ReDim slotSubmitted(threadcount - 1)
        For i = 0 To threadcount - 1
            slotDone(i) = New Threading.ManualResetEventSlim(True)
        Next
        ' A complex transform of N points needs 2N doubles, stored as alternating real and
        ' imaginary parts.
        bl = 2 * N
        For i = 0 To threadcount - 1
            ReDim buf2(i)(bl - 1)
            For j As Integer = 0 To k - 1
                ReDim buf3(i)(j)(bl - 1)
            Next
            ReDim buf4(i)(bl - 1)
            ReDim buf5(i)(bl - 1)
            If k > 1 Then
                For j As Integer = 0 To k - 1
                    ReDim taps(i)(j)(N - 1)
                    Array.Copy(filtertaps(j), taps(i)(j), N)
                Next
            End If
            fftwhin(i) = GCHandle.Alloc(buf4(i), GCHandleType.Pinned)
            fftwhout(i) = GCHandle.Alloc(buf5(i), GCHandleType.Pinned)
            ' Measure-mode planning times candidate algorithms on these buffers, which is why it
            ' runs here while they are still empty.
            fftwplan(i) = fftw.dft_1d(N, fftwhin(i).AddrOfPinnedObject, fftwhout(i).AddrOfPinnedObject, fftw_direction.Forward, fftw_flags.Measure)
        Next
        win = New WindowFunctions(N, WindowFunctions.wfType.Blackman)
        corecount = 0
        ' Adds NumberOfCores over every processor that WMI reports, so corecount covers all
        ' sockets.
        For Each item In New System.Management.ManagementObjectSearcher("Select * from Win32_Processor").Get
            corecount += Val(item("NumberOfCores").ToString)
        Next
    End Sub
    ''' <summary>
    ''' Reads ASCII lines split on LF and scans for the line that starts with "Numerator:". The k*N
    ''' lines after it are read as numbers, row by row. The file must have at least k*N lines beyond
    ''' 17, or an exception is thrown.
    ''' </summary>
    Public Function LoadFilterTaps(filename As String, k As Integer, N As Integer) As Double()()
        Dim s() As String
        s = My.Computer.FileSystem.ReadAllText(filename, System.Text.Encoding.ASCII).Split(vbLf)
        If s.Length - 17 < k * N Then Throw New ArgumentException(sprintf("%s.process - incorrect number %d of taps found in the filter file %s; %d expected.", Me.GetType.Name, s.Length - 17, filename, k * N))
        Dim h(k - 1)() As Double
        Dim i, j As Integer
        i = 0
        While Not s(i).StartsWith("Numerator:") : i += 1 : End While
        Dim scale As Double = -1
        For j = 0 To k - 1
            ReDim h(j)(N - 1)
            Dim row = h(j)
            For m As Integer = 0 To N - 1
                i += 1 : row(m) = CDbl(s(i))
                If Math.Abs(row(m)) > scale Then scale = Math.Abs(row(m))
            Next
        Next
        For j = 0 To k - 1
            Dim row = h(j)
            For m As Integer = 0 To N - 1
                ' Scales each row so that the largest magnitude in the set becomes 1.5. For
                ' example, if the largest magnitude is 0.2, every tap is divided by 0.1333, and
                ' 0.2 becomes 1.5.
                row(m) /= scale / 1.5
            Next
        Next
        Return h
    End Function
    ' process runs on thread-pool threads.  As such, care should also be
    ' taken that variables used in the process subroutine do not interfere with each other
    ' if called asynchronously.
    Private Sub process(ByVal info As frameinfo)
        Dim tstart As DateTime = [DateAndTime].Now
        ' n4 equals 2N, the number of interleaved doubles in one frame.
        Dim nm1 As Integer = N - 1, n4 As Integer = N << 1, n4m1 As Integer = n4 - 1
        Dim dr As Integer
        Dim k2 As Integer
        Dim i4 As Integer
        Dim ik As Integer = 0
        ' buf2 holds 2N shorts, so bytespersample must not exceed 4 for a frame to fit.
        Dim bytestoread = bytespersample * N

        Dim buf2 = info.buf2                ' short buffer holding original data read before conversion to complex
        Dim buf4 = info.buf4                ' double buffer holding current frame of data 
        Dim buf5 = info.buf5                ' double buffer holding the FFT of buf4
        Dim buf6 = info.buf6                ' double buffer holding the abs-squared values of buf5
        Array.Clear(buf6, 0, buf6.Length)
        Dim loc = _bufloc

        Dim jj As Integer, a As Double

        ' Primes the ring with the first k-1 frames. No spectrum is produced for them, because
        ' each output needs k frames.
        If info.buf1a IsNot Nothing Then
            Dim sdata = info.buf1a          ' byte buffer holding portion of original data
            dr = sdata.Length \ (bytespersample * N)
            ik = 0
            For k2 = 0 To k - 2
                Buffer.BlockCopy(sdata, ik * bytestoread, buf2, 0, bytestoread)
                Dim frame = info.buf3(ik)
                For i4 = 0 To n4 - 1
                    frame(i4) = buf2(i4)
                Next
                ik += 1
            Next
        Else
            Dim ddata = info.buf1b          ' Double buffer holding portion of original data
            If ddata Is Nothing Then
                Throw New InvalidOperationException("process(): info.buf1b is Nothing in Double path")
            End If
            dr = ddata.Length \ (n4)
            ik = 0
            For k2 = 0 To k - 2
                Array.Copy(ddata, ik * n4, info.buf3(ik), 0, n4)
                ik += 1
            Next
        End If

        Dim bound As Integer
        Dim ikstart As Integer = ik * bytestoread, ikbeginI As Integer = ik * n4
        ' Runs dr-k+1 times and takes frames k-1 through dr-1. With k>1, data must hold at least k
        ' frames.
        For i As Integer = 0 To dr - k
            If k > 1 Then
                ' With k>1, the new frame goes into the ring slot ik. With k=1, it goes straight
                ' into the plan's input buffer.
                loc = info.buf3(ik)
            Else
                loc = buf4
            End If

            If info.buf1a IsNot Nothing Then ' convert I and Q short data to complex data
                Buffer.BlockCopy(info.buf1a, ikstart, buf2, 0, bytestoread)
                ikstart += bytestoread
                For i4 = 0 To n4m1
                    loc(i4) = buf2(i4)
                Next
            Else
                Dim db = info.buf1b
                If db Is Nothing Then
                    Throw New InvalidOperationException("process(): buf1b is Nothing")
                End If
                Array.Copy(db, ikbeginI, loc, 0, n4)
                ikbeginI += n4
            End If

            If k > 1 Then
                Array.Clear(buf4, 0, n4)
                For jj = 0 To k - 1
                    ' jj=0 takes the oldest frame and jj=k-1 the newest. For example, with k=4 and
                    ' ik=3, jj 0 to 3 read ring slots 0, 1, 2 and 3.
                    Dim ikdiv = (ik + jj + 1) Mod k ' all intermediate frames are valid at this point
                    Dim bloc = 0
                    Dim loc1 = info.buf3(ikdiv)
                    Dim tap1 = info.taps(jj)
                    For i4 = 0 To nm1
                        a = tap1(i4)
                        buf4(bloc) += a * loc1(bloc)
                        bloc += 1
                        buf4(bloc) += a * loc1(bloc)
                        bloc += 1
                    Next
                Next
            Else
                If WindowFlag Then win.mult2(loc)
            End If
            ' Moves ik past the newest frame, so the slot it now names holds the oldest frame,
            ' which the next iteration overwrites.
            ik = (ik + 1) Mod k
            fftw.execute(info.fftwplan)
            ' Adds |X|² of each of the N bins into buf6. buf6 therefore needs at least N elements
            ' and is cleared at entry.
            For i4 = 0 To n4m1 Step 2
                Dim idx = i4 >> 1
                Dim re = buf5(i4)
                Dim im = buf5(i4 + 1)
                buf6(idx) += re * re + im * im
            Next
            ' Checks the clock every pollinterval frames. Past timelimit it stops early, and bound
            ' records how many frames were summed.
            If i Mod Me.pollinterval = 0 Then
                If [DateAndTime].Now.Subtract(tstart).TotalSeconds > info.timelimit Then
                    bound = i + 1
                    Exit For
                End If
            End If
        Next
        If bound = 0 Then bound = dr - k + 1
        ' Averages over the frames summed and divides by N. For example, dr=100 and k=4 give 97
        ' frames, so each bin is multiplied by 1/(97·256) when N=256.
        a = 1 / (bound * N)
        For i4 = 0 To n4m1 \ 2
            buf6(i4) *= a
        Next
    End Sub
    Public Function run(data As Byte(), result As Double()) As Double()
        Dim idx As Integer = currentthread
        If slotSubmitted(idx) Then slotDone(idx).Wait()
        info(idx).buf1a = data
        info(idx).buf1b = Nothing
        info(idx).buf2 = buf2(idx)
        info(idx).buf3 = buf3(idx)
        If k > 1 Then
            info(idx).taps = taps(idx)
        Else
            info(idx).taps = Nothing
        End If
        info(idx).buf4 = buf4(idx)
        info(idx).buf5 = buf5(idx)
        info(idx).buf6 = result
        info(idx).fftwplan = fftwplan(idx)
        ' For example, with integrationtime 1.0, 4 cores and 4 threads, the limit is
        ' 1.0·(4·0.85−0.4) = 3.0 seconds. With one core it is 0.45 seconds.
        info(idx).timelimit = integrationtime * (Math.Min(corecount, threadcount) * 0.85 - 0.4)
        ' Resets the event before queueing so that a wait on this slot cannot pass before
        ' processByIndex sets it.
        slotDone(idx).Reset()
        slotSubmitted(idx) = True
        If Not ThreadPool.QueueUserWorkItem(AddressOf processByIndex, idx) Then
            slotDone(idx).Set()
            Throw New InvalidOperationException("Unable to queue the spectral-processing worker.")
        End If
        ' Returns the result of the next slot, waiting if needed. The first threadcount-1 calls
        ' return Nothing. With threadcount=1 the call waits for the block it just queued. The
        ' returned array is the result argument of an earlier call, so callers must not reuse it
        ' until it comes back.
        currentthread = (currentthread + 1) Mod threadcount
        Dim nextidx As Integer = currentthread
        If Not slotSubmitted(nextidx) Then
            Return Nothing
        Else
            slotDone(nextidx).Wait()
            Return info(nextidx).buf6
        End If
    End Function
    Private Sub processByIndex(state As Object)
        Dim idx As Integer = CInt(state)
        Try
            process(info(idx))
        Finally
            slotDone(idx).Set()
        End Try
    End Sub
    ''' <summary>
    ''' If more than 200 items are waiting, the oldest are dropped until 100 remain. The
    ''' compare-exchange lets only one WorkerLoop be scheduled at a time.
    ''' </summary>
    Public Sub EnqueueWork(pi As frameinfo)
        Dim dropped As frameinfo
        If _q.Count > 200 Then
            Do While _q.Count > 100 AndAlso _q.TryDequeue(dropped)
            Loop
        End If
        _q.Enqueue(pi)
        If Interlocked.CompareExchange(_workerRunning, 1, 0) = 0 Then
            ThreadPool.QueueUserWorkItem(AddressOf WorkerLoop)
        End If
    End Sub
    Private Sub WorkerLoop(state As Object)
        Dim item As frameinfo
        Try
            While _q.TryDequeue(item)
                ' Items are processed one after another with the buffers and plan each carries.
                ' Results land in its buf6 with no signal.
                process(item)
            End While
        Finally
            ' Clears the flag, then checks the queue again. This catches an item queued after the
            ' drain loop ended but before the flag cleared, which would otherwise wait for the
            ' next EnqueueWork.
            Interlocked.Exchange(_workerRunning, 0)
            If Not _q.IsEmpty AndAlso Interlocked.CompareExchange(_workerRunning, 1, 0) = 0 Then
                ThreadPool.QueueUserWorkItem(AddressOf WorkerLoop)
            End If
        End Try
    End Sub
    Public Function run(data As Double(), result As Double()) As Double()
        Dim idx As Integer = currentthread
        If slotSubmitted(idx) Then slotDone(idx).Wait()
        info(idx).buf1a = Nothing
        info(idx).buf1b = data
        info(idx).buf2 = Nothing
        info(idx).buf3 = buf3(idx)
        If k > 1 Then
            info(idx).taps = taps(idx)
        Else
            info(idx).taps = Nothing
        End If
        info(idx).buf4 = buf4(idx)
        info(idx).buf5 = buf5(idx)
        info(idx).buf6 = result
        info(idx).fftwplan = fftwplan(idx)
        info(idx).timelimit = integrationtime * (Math.Min(corecount, threadcount) * 0.85 - 0.4)
        slotDone(idx).Reset()
        slotSubmitted(idx) = True
        If Not ThreadPool.QueueUserWorkItem(AddressOf processByIndex, idx) Then
            slotDone(idx).Set()
            Throw New InvalidOperationException("Unable to queue the spectral-processing worker.")
        End If
        currentthread = (currentthread + 1) Mod threadcount
        Dim nextidx As Integer = currentthread
        If Not slotSubmitted(nextidx) Then
            Return Nothing
        Else
            slotDone(nextidx).Wait()
            Return info(nextidx).buf6
        End If
    End Function
    ''' <summary>
    ''' Releases the FFTW plans and pinned handles through close before the base finalizer runs.
    ''' </summary>
    Public Sub finalize()
        close()
        MyBase.Finalize()
    End Sub
    ''' <summary>
    ''' Waits for all slots first, because a running process still uses the plans and buffers freed
    ''' here.
    ''' </summary>
    Public Sub close()
        waittofinish()
        For i As Integer = 0 To threadcount - 1
            fftw.destroy_plan(fftwplan(i))
            fftwhin(i).Free()
            fftwhout(i).Free()
        Next
    End Sub
    Public ReadOnly Property Latency() As Object
        Get
            Return threadcount
        End Get
    End Property
    Public Sub waittofinish()
        If slotDone IsNot Nothing Then
            For i As Integer = 0 To slotDone.Length - 1
                If slotSubmitted(i) Then slotDone(i).Wait()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Appends a separator, the message and the stack trace to the file, plus the inner exception's
    ''' stack trace when there is one. The Static writer and encoding are created on first call and
    ''' shared by later ones.
    ''' </summary>
    Public Shared Sub log(ByVal ex As Exception, Optional ByVal filename As String = "SpectralProcessing.log")
        Static logger As New elog(AddressOf My.Computer.FileSystem.WriteAllText)
        Static enc As System.Text.Encoding = System.Text.Encoding.ASCII
        logger(filename, "=========================================" & vbCrLf, True, enc)
        logger(filename, ex.Message & vbCrLf, True, enc)
        logger(filename, ex.StackTrace & vbCrLf, True, enc)
        If (ex.InnerException IsNot Nothing) Then
            logger(filename, "= = = = = = = = = = = = = = = = = = = = =" & vbCrLf, True, enc)
            logger(filename, ex.InnerException.StackTrace & vbCrLf, True, enc)
        End If
    End Sub
    ''' <summary>
    ''' Matches the parameters of FileSystem.WriteAllText, so log can bind that method to it.
    ''' </summary>
    Public Delegate Sub elog(file As String, text As String, append As Boolean, encoding As System.Text.Encoding)
End Class
