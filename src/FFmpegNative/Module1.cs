/*
 * Declares the native entry points the video code calls: Win32 kernel functions for sleeping and
 * mutexes, C runtime allocation and string length, and FFmpeg functions for demuxing, decoding,
 * scaling, filtering, encoding and muxing. Three helpers are built on them. LockMutex and
 * UnlockMutex wait on and release a Win32 handle read from inside a Mutex structure, so they must
 * be paired on the same thread. AllocPicture builds a frame backed by one av_malloc buffer.
 * ApplyFilter pushes a frame into the filter source and pulls the result from the sink held in the
 * writer data passed to it.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;

/// <summary>
/// Module containing unmanaged code exported functions and data.
/// </summary>
internal static class Module1
{
    /// <summary>
    /// Suspends the calling thread for p0 milliseconds; ApplyFilter uses it for a 1 ms pause
    /// between polls of the filter sink.
    /// </summary>
    [DllImport("KERNEL32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern void Sleep(uint p0);

    /// <summary>
    /// Takes its byte count as a 32-bit unsigned value, so a single request cannot exceed 4 GB;
    /// memory obtained here is paired with delete from the same runtime library.
    /// </summary>
    [DllImport("ucrtbased.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern unsafe void* @new(uint p0);

    [DllImport("ucrtbased.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern unsafe void delete(void* p0);

    /// <summary>
    /// Declarations without a DllImport name no library; PreserveSig keeps the native return value
    /// unchanged, so FFmpeg's negative error codes arrive as plain ints and are not turned into
    /// exceptions.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.AVFormatContext* OpenFormatContext(sbyte* p0);

    /// <summary>
    /// p1 and p2 are the source plane pointers and strides, p3 the first source row of the slice,
    /// p4 the slice height, p5 and p6 the destination planes and strides; the result is the height
    /// of the output slice.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int sws_scale(libffmpeg.SwsContext* p0, byte** p1, int* p2, int p3, int p4, byte** p5, int* p6);

    /// <summary>
    /// Returns 0 when a packet was read and a negative code at end of input or on error; each
    /// filled packet is later released with av_free_packet.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int av_read_frame(libffmpeg.AVFormatContext* p0, libffmpeg.AVPacket* p1);

    /// <summary>
    /// Sets *p2 to nonzero only when a complete picture was produced, since a decoder may consume
    /// packets without yet emitting a frame.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avcodec_decode_video2(libffmpeg.AVCodecContext* p0, libffmpeg.AVFrame* p1, int* p2, libffmpeg.AVPacket* p3);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe void av_free_packet(libffmpeg.AVPacket* p0);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe void sws_freeContext(libffmpeg.SwsContext* p0);

    /// <summary>
    /// Takes the address of the context pointer so it can free the context and clear the caller's
    /// pointer in one call.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe void avformat_close_input(libffmpeg.AVFormatContext** p0);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avcodec_close(libffmpeg.AVCodecContext* p0);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe void av_free(void* p0);

    /// <summary>
    /// Source width, height and format, then destination width, height and format, then scaling
    /// flags; both filter pointers and the parameter array may be null.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.SwsContext* sws_getContext(int p0, int p1, libffmpeg.AVPixelFormat p2, int p3, int p4, libffmpeg.AVPixelFormat p5, int p6, libffmpeg.SwsFilter* p7, libffmpeg.SwsFilter* p8, double* p9);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.AVFrame* av_frame_alloc();

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avcodec_open2(libffmpeg.AVCodecContext* p0, libffmpeg.AVCodec* p1, libffmpeg.AVDictionary** p2);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.AVCodec* avcodec_find_decoder(libffmpeg.AVCodecID p0);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avformat_find_stream_info(libffmpeg.AVFormatContext* p0, libffmpeg.AVDictionary** p1);

    /// <summary>
    /// Converts p3 UTF-16 characters, or a null-terminated string when p3 is -1, using code page
    /// p0; with p5 equal to 0 it writes nothing and returns the byte count needed.
    /// </summary>
    [DllImport("KERNEL32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern unsafe int WideCharToMultiByte(uint p0, uint p1, char* p2, int p3, sbyte* p4, int p5, sbyte* p6, int* p7);

    /// <summary>
    /// When *p0 is null, FFmpeg allocates the format context itself and stores it through p0.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avformat_open_input(libffmpeg.AVFormatContext** p0, sbyte* p1, libffmpeg.AVInputFormat* p2, libffmpeg.AVDictionary** p3);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern void av_register_all();

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int av_buffersink_get_frame(libffmpeg.AVFilterContext* p0, libffmpeg.AVFrame* p1);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int av_buffersrc_add_frame(libffmpeg.AVFilterContext* p0, libffmpeg.AVFrame* p1);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avfilter_graph_config(libffmpeg.AVFilterGraph* p0, void* p1);

    /// <summary>
    /// Parses the filter description p1 into the graph and links its open ends to the p2 input and
    /// p3 output lists.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avfilter_graph_parse(libffmpeg.AVFilterGraph* p0, sbyte* p1, libffmpeg.AVFilterInOut* p2, libffmpeg.AVFilterInOut* p3, void* p4);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe sbyte* av_strdup(sbyte* p0);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.AVFilterInOut* avfilter_inout_alloc();

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.AVBufferSinkParams* av_buffersink_params_alloc();

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avfilter_graph_create_filter(libffmpeg.AVFilterContext** p0, libffmpeg.AVFilter* p1, sbyte* p2, sbyte* p3, void* p4, libffmpeg.AVFilterGraph* p5);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.AVFilterGraph* avfilter_graph_alloc();

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.AVFilter* avfilter_get_by_name(sbyte* p0);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.AVCodec* avcodec_find_encoder(libffmpeg.AVCodecID p0);

    /// <summary>
    /// Sets option p1 to the string value p2 on object p0; p3 holds search flags, such as looking
    /// in child objects.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int av_opt_set(void* p0, sbyte* p1, sbyte* p2, int p3);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.AVStream* avformat_new_stream(libffmpeg.AVFormatContext* p0, libffmpeg.AVCodec* p1);

    /// <summary>
    /// Points the picture's plane pointers and line sizes into p1 without copying any pixels.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avpicture_fill(libffmpeg.AVPicture* p0, byte* p1, libffmpeg.AVPixelFormat p2, int p3, int p4);

    /// <summary>
    /// Returns the byte size of one p1 by p2 image in format p0, or a negative code on error.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern int avpicture_get_size(libffmpeg.AVPixelFormat p0, int p1, int p2);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int av_interleaved_write_frame(libffmpeg.AVFormatContext* p0, libffmpeg.AVPacket* p1);

    /// <summary>
    /// Rescales the packet's pts, dts and duration from time base p1 to time base p2.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe void av_packet_rescale_ts(libffmpeg.AVPacket* p0, libffmpeg.AVRational p1, libffmpeg.AVRational p2);

    /// <summary>
    /// Sets *p3 to nonzero only when an encoded packet was written into p1.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avcodec_encode_video2(libffmpeg.AVCodecContext* p0, libffmpeg.AVPacket* p1, libffmpeg.AVFrame* p2, int* p3);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe void av_init_packet(libffmpeg.AVPacket* p0);

    /// <summary>
    /// These free functions take the address of the pointer and set it to null after freeing.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe void av_frame_free(libffmpeg.AVFrame** p0);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe void avcodec_free_context(libffmpeg.AVCodecContext** p0);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe void avfilter_graph_free(libffmpeg.AVFilterGraph** p0);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avio_close(libffmpeg.AVIOContext* p0);

    /// <summary>
    /// Expects the address of the pointer to free, not the pointer itself, and clears it afterward.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe void av_freep(void* p0);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int av_write_trailer(libffmpeg.AVFormatContext* p0);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avformat_write_header(libffmpeg.AVFormatContext* p0, libffmpeg.AVDictionary** p1);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int avio_open(libffmpeg.AVIOContext** p0, sbyte* p1, int p2);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.AVFormatContext* avformat_alloc_context();

    /// <summary>
    /// Picks an output format from a short name p0, a file name p1 or a MIME type p2; any may be
    /// null.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe libffmpeg.AVOutputFormat* av_guess_format(sbyte* p0, sbyte* p1, sbyte* p2);

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern void avfilter_register_all();

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern void avcodec_register_all();

    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe void* av_malloc(uint p0);

    /// <summary>
    /// Writes a message for error code p0 into buffer p1 of p2 bytes; returns a negative value if
    /// no description exists.
    /// </summary>
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    public static extern unsafe int av_strerror(int p0, sbyte* p1, uint p2);

    /// <summary>
    /// Returns nonzero on success; it fails when the calling thread does not own the mutex.
    /// </summary>
    [DllImport("KERNEL32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern unsafe int ReleaseMutex(void* p0);

    /// <summary>
    /// p1 is the timeout in milliseconds; the return value reports whether ownership was acquired,
    /// abandoned or timed out.
    /// </summary>
    [DllImport("KERNEL32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern unsafe uint WaitForSingleObject(void* p0, uint p1);

    [DllImport("KERNEL32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern unsafe int CloseHandle(void* p0);

    /// <summary>
    /// p0 are security attributes, p1 nonzero makes the caller the initial owner, and p2 is an
    /// optional UTF-16 name.
    /// </summary>
    [DllImport("KERNEL32.dll", SetLastError = true, CallingConvention = CallingConvention.StdCall)]
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern unsafe void* CreateMutexW(_SECURITY_ATTRIBUTES* p0, int p1, char* p2);

    [DllImport("ucrtbased.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern unsafe void* malloc(uint p0);

    /// <summary>
    /// Counts bytes up to the terminating zero, excluding it.
    /// </summary>
    [DllImport("msvcrt.dll", SetLastError = true, CallingConvention = CallingConvention.Cdecl)]
    [SuppressUnmanagedCodeSecurity, MethodImpl(MethodImplOptions.Unmanaged)]
    public static extern unsafe uint strlen(sbyte* p0);

    /// <summary>
    /// Waits without timeout until the mutex handle is owned.
    /// </summary>
    internal static unsafe void LockMutex(Mutex* mutex)
    {
        // Reads the Win32 handle stored four bytes into the Mutex structure; uint.MaxValue is the
        // infinite timeout, so this call blocks until ownership is gained, and its result is not
        // examined.
        WaitForSingleObject(*(void**)((byte*)mutex + 4), uint.MaxValue);
    }

    /// <summary>
    /// Releases the mutex handle.
    /// </summary>
    internal static unsafe void UnlockMutex(Mutex* mutex)
    {
        // Uses the same four-byte offset as LockMutex; it must run on the thread that took the
        // lock, or Windows refuses the release.
        ReleaseMutex(*(void**)((byte*)mutex + 4));
    }

    /// <summary>
    /// Allocates a frame together with a picture buffer of the given format and size.
    /// </summary>
    internal static unsafe libffmpeg.AVFrame* AllocPicture(libffmpeg.AVPixelFormat pix_fmt, int width, int height)
    {
        // The frame is allocated first so its picture fields can later be pointed at the buffer.
        libffmpeg.AVFrame* picture = av_frame_alloc();
        if (picture == null)
        {
            return null;
        }

        // For example, YUV420P at 640 by 480 needs 640*480 luma bytes plus two quarter-size chroma
        // planes, giving 460800 bytes.
        int size = avpicture_get_size(pix_fmt, width, height);
        void* buffer = av_malloc((uint)size);
        if (buffer == null)
        {
            // Frees the empty frame so a failed buffer allocation leaks nothing; both failure
            // paths return null, so callers check a single value.
            av_free(picture);
            return null;
        }

        // The cast works because a frame begins with the same plane pointer and line size arrays
        // as a picture; the frame's planes then point into the single buffer.
        avpicture_fill((libffmpeg.AVPicture*)picture, (byte*)buffer, pix_fmt, width, height);
        return picture;
    }

    /// <summary>
    /// Pushes a frame into the filter source and pulls the filtered frame from the sink.
    /// </summary>
    internal static unsafe bool ApplyFilter(libffmpeg.AVFrame* pframe, libffmpeg.AVFrame* pSinkFrame, AForge.Video.FFMPEG.WriterPrivateData data)
    {
        // Both frames must exist before anything is pushed into the graph, so a null argument
        // leaves the filter state unchanged.
        if (pframe == null || pSinkFrame == null)
        {
            return false;
        }

        // Hands the input frame to the source filter context from the writer data; a negative
        // result ends the call before the sink is touched.
        if (av_buffersrc_add_frame(data.BufferSrcCtx, pframe) < 0)
        {
            return false;
        }

        // Counts failed polls of the sink, capping the wait at 10 tries with 1 ms pauses, about 9
        // ms of sleep in total.
        int attempts = 0;
        while (true)
        {
            // Any negative code from the sink, including one meaning no frame is ready yet,
            // returns false right away instead of retrying.
            if (av_buffersink_get_frame(data.BufferSinkCtx, pSinkFrame) < 0)
            {
                return false;
            }

            // pSinkFrame was already checked at entry, so the first successful sink read leaves
            // the loop.
            if (pSinkFrame != null)
            {
                break;
            }

            attempts = attempts + 1;
            if (attempts >= 10)
            {
                return false;
            }

            Sleep(1u);
        }

        // Copies the input timestamp onto the filtered frame so the encoder sees the same
        // presentation time for the output as for the input.
        pSinkFrame->pts = pframe->pts;
        return true;
    }
}
