using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using App.ConcurrencyDemo;
using App.Twain;
using Functions.Scanning.Models;
using Functions.Scanning.Pipeline;
using ValueType = App.ConcurrencyDemo.ValueType;


namespace Functions.Scanning.Native
{
    /// <summary>
    /// Loads the native TWAIN Data Source Manager dynamically without compile-time TWAIN assemblies.
    /// </summary>
    public sealed class DynamicNativeTwainProvider : IScannerProvider
    {
        #region Private fields

        private readonly IScanLogger _logger;

        #endregion


        #region Constructor

        /// <summary>Initializes a new provider instance.</summary>
        /// <param name="logger">The logger.</param>
        public DynamicNativeTwainProvider(IScanLogger logger)
        {
            _logger = logger;
        }

        #endregion


        #region IScannerProvider - Properties

        /// <inheritdoc />
        public string Name => "DYNAMIC_NATIVE_TWAIN";

        #endregion


        #region IScannerProvider - Events

        /// <inheritdoc />
        public event EventHandler<ScanPageReceivedEventArgs>? PageReceived;

        /// <inheritdoc />
        public event EventHandler<ScanLifecycleEventArgs>? ScanStarted;

        /// <inheritdoc />
        public event EventHandler<ScanLifecycleEventArgs>? ScanCompleted;

        /// <inheritdoc />
        public event EventHandler<ScanWarningEventArgs>? ScanWarning;

        #endregion


        #region IScannerProvider - Methods

        /// <inheritdoc />
        public bool IsAvailable()
        {
            // Only availability is checked here; nothing is loaded or opened, so this is cheap
            // enough to call before OpenAsync.
            DsmInfo dsm = DsmResolver.ResolvePreferred();
            bool ok = dsm.Exists && dsm.Loadable;

            if (!ok)
            {
                LogBridge.Warn($"IsAvailable -> false. Exists={dsm.Exists} Loadable={dsm.Loadable} DSM={dsm.DllName}", null);
            }

            return ok;
        }


        /// <inheritdoc />
        public Task<ProviderOpenResult> OpenAsync(ScanRequest request, IntPtr ownerHandle,
            string? correlationId, CancellationToken cancellationToken)
        {
            TwainSession2? ctx = null;

            try
            {
                // The DSM is resolved again rather than reusing an earlier IsAvailable result, so
                // a missing or unloadable manager yields a failed result instead of an exception.
                DsmInfo dsm = DsmResolver.ResolvePreferred();
                if (!dsm.Exists)
                {
                    LogBridge.Trace("No TWAIN DSM found.", correlationId);
                    return Task.FromResult(ProviderOpenResult.Fail("No TWAIN DSM found."));
                }

                if (!dsm.Loadable)
                {
                    LogBridge.Trace($"DSM '{dsm.DllName}' could not be loaded.", correlationId);
                    return Task.FromResult(ProviderOpenResult.Fail($"DSM '{dsm.DllName}' could not be loaded."));
                }

                LogBridge.Info($"Loading DSM '{dsm.DllName}'.", correlationId);

                // The module handle is stored in the session below and freed only when the session
                // is disposed, so the delegates built from it stay callable for the whole session.
                IntPtr module = NativeLibraryLoader.LoadLibrary(dsm.DllName);

                // Every delegate below wraps this one DSM_Entry export. They differ only in how
                // the last argument is marshalled: a handle, an identity, a capability, a
                // user-interface block, an event, pending transfers or a status.
                IntPtr fnPtr = NativeLibraryLoader.GetProcAddress(module, "DSM_Entry");

                // The host window exists before the session is created so its handle can serve as
                // the owner that parents the DSM and the source UI.
                TwainHostWindow host = new TwainHostWindow();
                LogBridge.Info($"Host window created hwnd=0x{host.Handle.ToInt64():X}.", correlationId);

                // The session is assigned to ctx before any TWAIN call, so the catch block can
                // dispose whatever was opened when a later step throws.
                ctx = new TwainSession2(request, host.Handle)
                {
                    Dsm = dsm,
                    ModuleHandle = module,
                    HostWindow = host,

                    DsmIntPtr = Marshal.GetDelegateForFunctionPointer<DsmPtrEntry>(fnPtr),
                    DsmIdentity = Marshal.GetDelegateForFunctionPointer<DsmIdentityEntry>(fnPtr),
                    DsmCapability = Marshal.GetDelegateForFunctionPointer<DsmCapabilityEntry>(fnPtr),
                    DsmUserInterface = Marshal.GetDelegateForFunctionPointer<DsmUserInterfaceEntry>(fnPtr),
                    DsmEvent = Marshal.GetDelegateForFunctionPointer<ProcessCallbackPrimary>(fnPtr),
                    DsmPendingXfers = Marshal.GetDelegateForFunctionPointer<ProcessCallbackTertiary>(fnPtr),
                    DsmStatus = Marshal.GetDelegateForFunctionPointer<ProcessCallbackSecondary>(fnPtr),
                    DsmNullDestIntPtr = Marshal.GetDelegateForFunctionPointer<TwainSession2.IntPtrDsmEntry>(fnPtr),
                    DsmNullDestIdentity = Marshal.GetDelegateForFunctionPointer<TwainSession2.IdentityDsmEntry>(fnPtr),

                    AppId = TwainIdentity.Create(),
                    SourceId = default,
                    State = TwainState.PreSession
                };

                // This must run before OpenDsm. It rejects a non-STA thread or a zero owner handle
                // before any native call is made.
                EnsureStaThread(ctx, correlationId);
                OpenDsm(ctx, correlationId);

                // When the user picks a source here, SourceSelected becomes true and OpenSource
                // skips the name lookup and the default source.
                if (request.ShowSourceSelector)
                {
                    LogBridge.Info("Showing TWAIN source selector dialog.", correlationId);
                    if (!TryUserSelectSource(ctx, correlationId))
                    {
                        LogBridge.Warn("User cancelled source selection.", correlationId);
                        // Disposing closes the already opened DSM, frees the module and destroys
                        // the host window. Clearing ctx keeps the catch block from disposing it a
                        // second time.
                        ctx.Dispose();
                        ctx = null;
                        return Task.FromResult(ProviderOpenResult.Fail("User cancelled source selection."));
                    }
                }

                OpenSource(ctx, correlationId);

                // If negotiation is skipped, the source keeps its own defaults for resolution,
                // pixel type, duplex and transfer count.
                if (request.NegotiateCapabilities)
                {
                    LogBridge.Info("Negotiating capabilities.", correlationId);
                    NegotiateCapabilities(ctx, correlationId);
                }

                LogBridge.Verbose($"Provider open succeeded. DSM={dsm.DllName}", correlationId);
                // Ownership of the session passes to the caller here. It must later go back
                // through CloseAsync so the source and DSM are closed.
                return Task.FromResult(ProviderOpenResult.Ok(ctx, $"DSM loaded: {dsm.DllName}"));
            }
            catch (Exception ex)
            {
                _logger.Error("Dynamic native TWAIN OpenAsync failed.", correlationId, ex);
                LogBridge.Error("OpenAsync failed.", ex, correlationId);

                if (ctx is not null)
                {
                    // A dispose failure is discarded so the original exception stays the reported
                    // cause.
                    try { ctx.Dispose(); } catch { /* swallowed */ }
                }

                return Task.FromResult(ProviderOpenResult.Fail("Dynamic native TWAIN initialization failed.", ex));
            }
        }


        /// <summary>
        /// Calls DSM_Entry with DG_CONTROL, DAT_IDENTITY, MSG_USERSELECT so the user can pick a data source.
        /// Returns <see langword="false"/> when the user cancels the dialog.
        /// </summary>
        private bool TryUserSelectSource(TwainSession2 c, string? correlationId)
        {
            // The destination is zero because this request goes to the DSM itself. The DSM writes
            // the chosen source identity into SourceId.
            DsmResult rc = c.DsmNullDestIdentity(
                ref c.AppId,
                IntPtr.Zero,
                DataGroup.Control,
                DataArgType.Identity,
                MessageId.UserSelect,
                ref c.SourceId);

            // Cancel is checked before ThrowIfError so that a user dismissing the dialog is
            // reported as a plain failed open, not as an exception.
            if (rc == DsmResult.Cancel)
            {
                LogBridge.Warn("UserSelect: user cancelled.", correlationId);
                return false;
            }

            TwainErrors.ThrowIfError(rc, "Source selector dialog failed.");

            c.SourceSelected = true;
            LogBridge.Info($"Source selected: '{AsciiCodec.FromFixedBytes(c.SourceId.ProductName)}'.", correlationId);
            return true;
        }


        /// <inheritdoc />
        public Task<ScanResult> AcquireAsync(ProviderContext context, string? correlationId, CancellationToken cancellationToken)
        {
            TwainSession2 c = (TwainSession2)context;
            // The whole acquisition runs synchronously on the calling thread, because it pumps
            // that thread's window messages. The returned task is already complete.
            return Task.FromResult(AcquireInternal(c, correlationId, cancellationToken));
        }


        private ScanResult AcquireInternal(TwainSession2 c, string? correlationId, CancellationToken ct)
        {
            // Pages gathered so far are disposed and cleared on every failure path, so callers
            // only ever receive pages from a scan that succeeded.
            List<ScannedPage> pages = new List<ScannedPage>();
            Stopwatch sw = Stopwatch.StartNew();

            try
            {
                ScanStarted?.Invoke(this, new ScanLifecycleEventArgs(correlationId, Name,
                    $"Native acquisition started using {c.Dsm?.DllName}."));

                LogBridge.Info($"Acquire start. DSM={c.Dsm?.DllName}", correlationId);

                // Once the source is enabled, every exit path disables it: the normal end, the
                // page-count stop, and each catch through TryDisableOnFailure.
                EnableSource(c, correlationId);

                DateTime startedUtc = DateTime.UtcNow;
                int capturedPages = 0;
                bool endOfSession = false;

                while (!endOfSession)
                {
                    ct.ThrowIfCancellationRequested();

                    // The timeout is measured from when the source was enabled and is checked only
                    // between messages. A single TransferLoop run can therefore go past it.
                    if (DateTime.UtcNow - startedUtc > c.Request.Timeout)
                    {
                        LogBridge.Debug($"Acquisition timed out after {c.Request.Timeout}.", correlationId);
                        throw new TimeoutException("TWAIN acquisition timed out.");
                    }

                    // The last argument 1 removes the message from the queue. Each message is then
                    // either consumed by the source or translated and dispatched, never both.
                    if (MessagePump.PeekMessage(out WinMessage msg, IntPtr.Zero, 0u, 0u, 1u))
                    {
                        // The source reads the raw window message through pEvent, so the message
                        // is copied into unmanaged memory that stays valid for the call.
                        EventBuffer ev = new EventBuffer
                        {
                            pEvent = Marshal.AllocHGlobal(Marshal.SizeOf<WinMessage>()),
                            TWMessage = 0
                        };

                        try
                        {
                            Marshal.StructureToPtr(msg, ev.pEvent, false);

                            DsmResult eventRc = c.DsmEvent(
                                ref c.AppId,
                                ref c.SourceId,
                                DataGroup.Control,
                                DataArgType.Event,
                                MessageId.ProcessEvent,
                                ref ev);

                            // Only a DSEvent result means the source consumed the message. Any
                            // other result is treated as an ordinary window message for the
                            // application.
                            if (eventRc == DsmResult.DSEvent)
                            {
                                // TWMessage is cut down to 16 bits before the compare because
                                // MessageId values are 16-bit. Source messages not listed here are
                                // ignored.
                                switch ((MessageId)(ushort)ev.TWMessage)
                                {
                                    case MessageId.XFerReady:
                                        LogBridge.Info("XferReady received.", correlationId);
                                        // capturedPages is passed by reference, so the page-count
                                        // check below sees the pages this transfer loop added.
                                        TransferLoop(c, pages, ref capturedPages, correlationId, ct);
                                        break;

                                    case MessageId.CloseDSReq:
                                    case MessageId.CloseDSOK:
                                        LogBridge.Info($"DS requested close ({(MessageId)(ushort)ev.TWMessage}).", correlationId);
                                        endOfSession = true;
                                        break;

                                    case MessageId.DeviceEvent:
                                        LogBridge.Warn("Device event reported by TWAIN source.", correlationId);
                                        ScanWarning?.Invoke(this, new ScanWarningEventArgs(correlationId, Name,
                                            "Device event reported by TWAIN source."));
                                        break;
                                }
                            }
                            else
                            {
                                // Not a source event: the message was not for us
                                MessagePump.TranslateMessage(ref msg);
                                // Dispatching keeps the host window and any non-modal source UI
                                // responsive while the loop waits for source events.
                                MessagePump.DispatchMessage(ref msg);
                            }
                        }
                        finally
                        {
                            if (ev.pEvent != IntPtr.Zero)
                                Marshal.FreeHGlobal(ev.pEvent);
                        }
                    }
                    else
                    {
                        ct.ThrowIfCancellationRequested();
                        // The short sleep keeps an empty queue from spinning the CPU. Cancellation
                        // is checked just before it, so a cancel takes effect within about one
                        // interval.
                        Thread.Sleep(15);
                    }

                    // Stop once the requested page count has been captured
                    if (c.Request.PageCount > 0 && capturedPages >= c.Request.PageCount)
                    {
                        LogBridge.Verbose($"PageCount target reached ({capturedPages}).", correlationId);
                        // The source is disabled right away, so it sends no more XferReady after
                        // the target count is reached.
                        DisableSourceIfNeeded(c, false, correlationId);
                        endOfSession = true;
                    }
                }

                // This runs after the early disable above as well. The state check inside
                // DisableSourceIfNeeded turns the second call into a no-op.
                DisableSourceIfNeeded(c, false, correlationId);

                sw.Stop();
                LogBridge.Verbose($"Acquire done. Pages={pages.Count} ElapsedMs={sw.ElapsedMilliseconds}", correlationId);

                ScanCompleted?.Invoke(this, new ScanLifecycleEventArgs(correlationId, Name,
                    $"Scan completed using {c.Dsm?.DllName}."));

                // The source is left open, not closed, so the same session could be enabled again.
                // Closing happens when the context is disposed.
                return ScanResult.Ok(pages, Name, correlationId, $"Scan completed using {c.Dsm?.DllName}.");
            }
            catch (OperationCanceledException ex)
            {
                LogBridge.Warn("Acquire cancelled.", correlationId);
                TryDisableOnFailure(c, correlationId);
                DisposePages(pages);
                // A cancel raised by the source inside TransferLoop also lands here, so a
                // source-side cancel and a caller cancel both report Cancelled.
                return ScanResult.Fail(ScanStatus.Cancelled, Name, correlationId, "Cancelled.", ex);
            }
            catch (TimeoutException ex)
            {
                LogBridge.Debug($"Acquire timed out: {ex.Message}", correlationId);
                TryDisableOnFailure(c, correlationId);
                DisposePages(pages);
                return ScanResult.Fail(ScanStatus.Timeout, Name, correlationId, "Timed out.", ex);
            }
            catch (Exception ex)
            {
                TryDisableOnFailure(c, correlationId);
                DisposePages(pages);
                _logger.Error("Dynamic native TWAIN AcquireInternal failed.", correlationId, ex);
                LogBridge.Error("AcquireInternal failed.", ex, correlationId);
                return ScanResult.Fail(ScanStatus.TransferFailed, Name, correlationId, "Transfer failed.", ex);
            }
        }


        /// <summary>
        /// Transfers pages after an XferReady event fires, one native image per iteration.
        /// Every transfer is ended with MSG_ENDXFER; the loop stops when no transfers are pending
        /// or when the requested page count has been reached, in which case the feeder is stopped.
        /// </summary>
        private void TransferLoop(TwainSession2 c, List<ScannedPage> pages, ref int capturedPages, string? correlationId, CancellationToken ct)
        {
            do
            {
                ct.ThrowIfCancellationRequested();

                // GET: receive a DIB handle via native transfer.

                IntPtr hDib = IntPtr.Zero;

                // Native transfer hands over a global memory handle to a DIB. From here on this
                // code owns the handle and must free it, which the finally below does.
                DsmResult transferRc = c.DsmIntPtr(ref c.AppId, ref c.SourceId, DataGroup.Image, DataArgType.ImageNativeXfer, MessageId.Get, ref hDib);

                bool cancelled = false;
                Exception? pageError = null;

                // A zero handle with XferDone matches none of the branches. Nothing is added and
                // the transfer is still ended below.
                if (transferRc == DsmResult.XferDone && hDib != IntPtr.Zero)
                {
                    try
                    {
                        Stopwatch dibSw = Stopwatch.StartNew();
                        Bitmap bitmap = DibToBitmap(hDib);
                        dibSw.Stop();

                        capturedPages++;
                        // In duplex mode, pages 2, 4, 6 and so on are flagged as even. For
                        // example, with two sheets the pages are 1 (odd), 2 (even), 3 (odd), 4
                        // (even). Outside duplex the flag is always false.
                        bool even = c.Request.Duplex && (capturedPages % 2 == 0);
                        ScannedPage page = new ScannedPage(capturedPages, bitmap, even);
                        pages.Add(page);

                        LogBridge.Verbose($"Page {capturedPages} built. {bitmap.Width}x{bitmap.Height} {bitmap.PixelFormat} ElapsedMs={dibSw.ElapsedMilliseconds}", correlationId);

                        // Subscribers run synchronously on the scanning thread while the source is
                        // still in the transfer state. An exception thrown by a handler takes the
                        // page-error path.
                        PageReceived?.Invoke(this, new ScanPageReceivedEventArgs(correlationId, Name, page));
                    }
                    catch (Exception ex)
                    {
                        Log($"DibToBitmap failed: {ex.GetType().Name}: {ex.Message}", 1);
                        LogBridge.Error("DibToBitmap failed.", ex, correlationId);

                        // The transfer is still ended below; the error is rethrown afterwards.
                        pageError = ex;
                    }
                    finally
                    {
                        if (hDib != IntPtr.Zero)
                            WinNative.GlobalFree(hDib);
                    }
                }
                else if (transferRc == DsmResult.Cancel)
                {
                    LogBridge.Warn("TWAIN source cancelled the transfer.", correlationId);
                    cancelled = true;
                }
                else if (transferRc != DsmResult.Success && transferRc != DsmResult.XferDone)
                {
                    LogBridge.Debug($"Native transfer failed. rc={transferRc}", correlationId);
                    pageError = TwainErrors.CreateStatusException(c, "Native transfer failed.");
                }

                // Always end the transfer, also after a failure
                PendingTransfers pending = default;
                // EndXfer must follow every Get, whatever its outcome, before the source accepts
                // another request. The error and cancel exceptions are therefore held back until
                // after this call.
                DsmResult endRc = c.DsmPendingXfers(ref c.AppId, ref c.SourceId, DataGroup.Control, DataArgType.PendingXfers, MessageId.EndXfer, ref pending);

                if (endRc != DsmResult.Success)
                {
                    LogBridge.Warn($"EndXfer returned rc={endRc}.", correlationId);
                }

                if (cancelled)
                    throw new OperationCanceledException("TWAIN source cancelled the transfer.");

                if (pageError != null)
                    throw pageError;

                // A zero count ends this batch, and control goes back to the message loop to wait
                // for the close request. A non-zero count, including the unknown-count value, goes
                // round for the next image.
                if (pending.Count == 0)
                {
                    LogBridge.Info("No more pending transfers.", correlationId);
                    return;
                }
            }
            while (c.Request.PageCount <= 0 || capturedPages < c.Request.PageCount);

            // Reached here only if Request.PageCount was set and target was reached.
            LogBridge.Verbose($"PageCount target reached during transfer ({capturedPages}). Stopping feeder.", correlationId);
            try
            {
                PendingTransfers stopPending = default;
                // StopFeeder asks the source to stop feeding further sheets. Its result is
                // ignored, and the source is disabled afterwards by the page-count check in
                // AcquireInternal.
                c.DsmPendingXfers(ref c.AppId, ref c.SourceId, DataGroup.Control, DataArgType.PendingXfers, MessageId.StopFeeder, ref stopPending);
            }
            catch
            {
                // Feeder stop is best-effort.
            }
        }


        /// <summary>
        /// Converts a TWAIN DIB (BITMAPINFOHEADER + color table + pixel data) memory handle
        /// into a System.Drawing.Bitmap, honouring bottom-up vs top-down DIB rows.
        /// The resolution from the DIB header is applied to the bitmap.
        /// </summary>
        private static Bitmap DibToBitmap(IntPtr hDib)
        {
            // Locking returns a pointer to the header at the start of the DIB. Everything below is
            // an offset from this pointer, and it stays valid only until the unlock in the
            // finally.
            IntPtr lockedPtr = WinNative.GlobalLock(hDib);
            if (lockedPtr == IntPtr.Zero)
                throw new InvalidOperationException("GlobalLock failed on DIB handle.");

            try
            {
                BitmapInfoHeader bih = Marshal.PtrToStructure<BitmapInfoHeader>(lockedPtr);

                int width = bih.biWidth;
                // The header may hold a negative height, so the absolute value is used for the row
                // count.
                int height = Math.Abs(bih.biHeight);
                int bitCount = bih.biBitCount;
                bool bottomUp = bih.biHeight < 0;

                // For 8 bits or fewer, a biClrUsed of zero means a full palette of 2^bitCount
                // entries. For example, 8-bit gives 256 entries, 1-bit gives 2, and 24- or 32-bit
                // gives no palette.
                int paletteEntries = bitCount <= 8
                    ? (int)(bih.biClrUsed == 0 ? (1u << bitCount) : bih.biClrUsed)
                    : 0;

                // The pixel data starts after the header size reported by the DIB itself, not
                // after a fixed header size, and then after the 4-byte palette entries.
                int imageHeaderSize = bih.biSize;
                int paletteSize = paletteEntries * 4;
                IntPtr pixelBase = lockedPtr + imageHeaderSize + paletteSize;

                // DIB rows are padded to 4-byte boundaries. For example, 2550 pixels at 1 bpp
                // gives (2550 + 31) / 32 * 4 = 320 bytes per row, and at 24 bpp gives 7652 bytes.
                int srcStride = (width * bitCount + 31) / 32 * 4;

                Bitmap bitmap;

                if (bitCount <= 8)
                {
                    bitmap = BuildIndexedBitmap(lockedPtr, pixelBase, width, height, bitCount, srcStride, bottomUp, imageHeaderSize, paletteEntries);
                }
                else
                {
                    // Any depth above 8 other than 32 is read as 24-bit RGB.
                    PixelFormat pixelFormat = bitCount == 32 ? PixelFormat.Format32bppRgb : PixelFormat.Format24bppRgb;

                    bitmap = new Bitmap(width, height, pixelFormat);
                    System.Drawing.Imaging.BitmapData bmpData = bitmap.LockBits(
                        new Rectangle(0, 0, width, height),
                        System.Drawing.Imaging.ImageLockMode.WriteOnly,
                        pixelFormat);

                    try
                    {
                        // Only the meaningful bytes of each row are copied, not the padding,
                        // because the source stride and the bitmap stride can differ. For example,
                        // 2550 pixels at 24 bpp is 7650 bytes against a 7652-byte source stride.
                        int rowByteCount = (width * bitCount + 7) / 8;
                        byte[] rowBuffer = new byte[rowByteCount];

                        for (int y = 0; y < height; y++)
                        {
                            // Source rows are picked in the order set by bottomUp, so the bitmap's
                            // row 0 always receives the DIB row that the header places at the top.
                            int srcRow = bottomUp ? y : (height - 1 - y);
                            IntPtr src = pixelBase + (srcRow * srcStride);
                            IntPtr dst = bmpData.Scan0 + (y * bmpData.Stride);

                            Marshal.Copy(src, rowBuffer, 0, rowByteCount);
                            Marshal.Copy(rowBuffer, 0, dst, rowByteCount);
                        }
                    }
                    finally
                    {
                        bitmap.UnlockBits(bmpData);
                    }
                }

                // Propagate resolution from DIB header
                try
                {
                    // Pixels per metre are converted to dots per inch. For example, 11811 × 0.0254
                    // gives 300 dpi. The header resolution is applied only when both axes are
                    // positive.
                    float xdpi = bih.biXPelsPerMeter > 0 ? bih.biXPelsPerMeter * 0.0254f : 0f;
                    float ydpi = bih.biYPelsPerMeter > 0 ? bih.biYPelsPerMeter * 0.0254f : 0f;
                    if (xdpi > 0 && ydpi > 0)
                        bitmap.SetResolution(xdpi, ydpi);
                }
                catch { /* resolution is cosmetic */ }

                return bitmap;
            }
            finally
            {
                // Unlocking does not free the DIB handle. TransferLoop frees it after this
                // returns.
                WinNative.GlobalUnlock(hDib);
            }
        }


        /// <summary>
        /// Builds a Format1bppIndexed, Format4bppIndexed or Format8bppIndexed Bitmap from a TWAIN DIB,
        /// copying the palette from the DIB color table.
        /// </summary>
        private static Bitmap BuildIndexedBitmap(IntPtr lockedPtr, IntPtr pixelBase, int width, int height,
            int bitCount, int srcStride, bool bottomUp, int biSize, int paletteEntries)
        {
            PixelFormat pf = bitCount switch
            {
                1 => PixelFormat.Format1bppIndexed,
                4 => PixelFormat.Format4bppIndexed,
                8 => PixelFormat.Format8bppIndexed,
                _ => PixelFormat.Format24bppRgb
            };

            Bitmap bitmap = new Bitmap(width, height, pf);

            // Palette returns a copy, so the edited copy has to be assigned back to the bitmap
            // below for the colours to take effect.
            ColorPalette pal = bitmap.Palette;
            // Entries beyond the bitmap's palette size are dropped. For example, a 4-bit bitmap
            // holds 16 entries even if the DIB lists more.
            int copyEntries = Math.Min(paletteEntries, pal.Entries.Length);
            for (int i = 0; i < copyEntries; i++)
            {
                // Each RGBQUAD is 4 bytes: B, G, R, Reserved
                int offset = biSize + (i * 4);
                // Read as a little-endian int, the B, G, R bytes give blue in the low byte and red
                // in bits 16 to 23.
                int rgb = Marshal.ReadInt32(lockedPtr + offset);
                pal.Entries[i] = Color.FromArgb(
                    (rgb >> 16) & 0xFF,
                    (rgb >> 8) & 0xFF,
                    rgb & 0xFF);
            }
            bitmap.Palette = pal;

            System.Drawing.Imaging.BitmapData bmpData = bitmap.LockBits(
                new Rectangle(0, 0, width, height),
                System.Drawing.Imaging.ImageLockMode.WriteOnly,
                pf);

            try
            {
                int rowByteCount = (width * bitCount + 7) / 8;
                byte[] rowBuffer = new byte[rowByteCount];

                for (int y = 0; y < height; y++)
                {
                    int srcRow = bottomUp ? y : (height - 1 - y);
                    IntPtr src = pixelBase + (srcRow * srcStride);
                    IntPtr dst = bmpData.Scan0 + (y * bmpData.Stride);

                    Marshal.Copy(src, rowBuffer, 0, rowByteCount);
                    Marshal.Copy(rowBuffer, 0, dst, rowByteCount);
                }
            }
            finally
            {
                bitmap.UnlockBits(bmpData);
            }

            return bitmap;
        }


        /// <inheritdoc />
        public Task CloseAsync(ProviderContext context, string? correlationId)
        {
            try
            {
                LogBridge.Info("CloseAsync: disposing context.", correlationId);

                // Disposing the context disables and closes the source, closes the DSM and frees
                // the module. It should run on the same STA thread that opened it.
                context.Dispose();
                return Task.CompletedTask;
            }
            catch (Exception ex)
            {
                _logger.Error("Dynamic native TWAIN CloseAsync failed.", correlationId, ex);
                LogBridge.Error("CloseAsync failed.", ex, correlationId);
                throw;
            }
        }

        #endregion


        #region Private methods - TWAIN lifecycle


        /// <summary>
        /// Validates that the call is being made on a Single Thread Apartment thread and that the host handle is valid,
        /// throwing <see cref="InvalidOperationException"/> otherwise.
        /// </summary>
        /// <param name="c">The native context carrying the host handle.</param>
        /// <param name="correlationId">Correlation identifier propagated to every log entry.</param>
        private void EnsureStaThread(TwainSession2 c, string? correlationId)
        {
            // The DSM and source are driven through window messages on this thread, so the thread
            // that opens the session has to be STA and pump its messages.
            if (Thread.CurrentThread.GetApartmentState() != ApartmentState.STA)
            {
                LogBridge.Trace("OpenDSM invoked on non-STA thread.", correlationId);
                throw new InvalidOperationException(
                    "TWAIN OpenDSM must be called from an STA thread. " +
                    $"Current apartment: {Thread.CurrentThread.GetApartmentState()}");
            }

            if (c.OwnerHandle == IntPtr.Zero)
            {
                LogBridge.Trace("OpenDSM invoked with NULL owner handle.", correlationId);
                throw new InvalidOperationException(
                    "A valid owner window handle (HWND) is required to open the DSM.");
            }
        }


        /// <summary>
        /// Step 1: open the DSM with the owner window as parent (DG_CONTROL / DAT_PARENT / MSG_OPENDSM).
        /// </summary>
        /// <param name="c">The native context with the loaded DSM and identity structures.</param>
        /// <param name="correlationId">Correlation identifier propagated to every log entry.</param>
        private void OpenDsm(TwainSession2 c, string? correlationId)
        {
            // A copy of the owner handle is taken because the DSM entry point takes the parent by
            // reference.
            IntPtr host = c.OwnerHandle;

            TwainErrors.ThrowIfError(
                c.DsmNullDestIntPtr(ref c.AppId, IntPtr.Zero, DataGroup.Control, DataArgType.Parent, MessageId.OpenDSM, ref host),
                "Failed to open DSM.");

            // This state value drives every later cleanup decision. DisposeNative closes the DSM
            // only once the state has reached DsmOpen.
            c.State = TwainState.DsmOpen;
            LogBridge.Info("DSM opened.", correlationId);
        }


        /// <summary>
        /// Step 2: open the data source — by name, GetDefault, or carry over the selection
        ///  made via <see cref="TryUserSelectSource"/>.
        /// </summary>
        /// <param name="c">The native context with the loaded DSM and identity structures.</param>
        /// <param name="correlationId">Correlation identifier propagated to every log entry.</param>
        private void OpenSource(TwainSession2 c, string? correlationId)
        {
            // Selection order: a source picked in the dialog, then one named in the request, then
            // the DSM default.
            if (!c.SourceSelected)
            {
                if (!String.IsNullOrWhiteSpace(c.Request.SourceName))
                {
                    if (!TrySelectSource(c, c.Request.SourceName, correlationId))
                    {
                        LogBridge.Debug($"TWAIN source '{c.Request.SourceName}' was not found.", correlationId);
                        throw new InvalidOperationException($"TWAIN source '{c.Request.SourceName}' was not found.");
                    }
                    c.SourceSelected = true;
                }
                else
                {
                    TwainErrors.ThrowIfError(
                        c.DsmNullDestIdentity(ref c.AppId, IntPtr.Zero, DataGroup.Control, DataArgType.Identity, MessageId.GetDefault, ref c.SourceId),
                        "Failed to get default TWAIN source.");
                    c.SourceSelected = true;
                    LogBridge.Info($"Default source resolved: '{AsciiCodec.FromFixedBytes(c.SourceId.ProductName)}'.", correlationId);
                }
            }

            // OpenDS completes the identity in SourceId, and every later call sends that identity
            // to address the source.
            TwainErrors.ThrowIfError(
                c.DsmNullDestIdentity(ref c.AppId, IntPtr.Zero, DataGroup.Control, DataArgType.Identity, MessageId.OpenDS, ref c.SourceId),
                "Failed to open TWAIN data source.");

            c.State = TwainState.SourceOpen;
            LogBridge.Info($"Source opened: '{AsciiCodec.FromFixedBytes(c.SourceId.ProductName)}'.", correlationId);
        }


        /// <summary>
        /// Enumerates every Data Source via MSG_GETFIRST / MSG_GETNEXT and selects the one whose ProductName
        /// matches <paramref name="sourceName"/> using a case-insensitive comparison.
        /// </summary>
        /// <param name="c">The native context with the loaded DSM and identity structures.</param>
        /// <param name="sourceName">The product name to search for.</param>
        /// <param name="correlationId">Correlation identifier propagated to every log entry.</param>
        private bool TrySelectSource(TwainSession2 c, string sourceName, string? correlationId)
        {
            IdentityStruct identity = default;
            DsmResult rc = c.DsmNullDestIdentity(ref c.AppId, IntPtr.Zero, DataGroup.Control, DataArgType.Identity, MessageId.GetFirst, ref identity);

            // Enumeration ends on the first non-Success result, usually the end-of-list code. An
            // empty list therefore returns false at once.
            while (rc == DsmResult.Success)
            {
                string productName = AsciiCodec.FromFixedBytes(identity.ProductName);

                // Product names are compared without regard to case. The first match in
                // enumeration order is taken, so duplicate names always resolve to the earliest
                // source.
                if (String.Equals(productName, sourceName, StringComparison.OrdinalIgnoreCase))
                {
                    c.SourceId = identity;
                    LogBridge.Info($"Source match found: '{productName}'.", correlationId);
                    return true;
                }

                rc = c.DsmNullDestIdentity(ref c.AppId, IntPtr.Zero, DataGroup.Control, DataArgType.Identity, MessageId.GetNext, ref identity);
            }

            LogBridge.Warn($"Source '{sourceName}' not found in enumeration.", correlationId);
            return false;
        }


        /// <summary>
        /// Step 2b: negotiate capabilities (transfer mechanism, resolution, pixel type, feeder, duplex, page count).
        /// Rejected optional capabilities are only logged; required ones throw.
        /// </summary>
        /// <param name="c">The native context with the loaded DSM and identity structures.</param>
        /// <param name="correlationId">Correlation identifier propagated to every log entry.</param>
        private void NegotiateCapabilities(TwainSession2 c, string? correlationId)
        {
            // 0 selects native transfer, the only mechanism TransferLoop handles. This is the one
            // required capability here, so a source that rejects it fails the open.
            SetCapabilityInt16(c, CapabilityId2.XferMech, (short)0, false, correlationId);

            // Resolution is set as a fixed-point value on both axes, with the same dpi for X and
            // Y.
            SetCapabilityFix32(c, CapabilityId2.XResolution, c.Request.ResolutionDpi, true, correlationId);
            SetCapabilityFix32(c, CapabilityId2.YResolution, c.Request.ResolutionDpi, true, correlationId);

            // 0, 1 and 2 are the TWAIN pixel-type codes for black-and-white, gray and RGB. Any
            // other mode falls back to RGB.
            short pt = c.Request.PixelMode switch
            {
                PixelMode.BlackAndWhite => (short)0,
                PixelMode.Gray => (short)1,
                _ => (short)2
            };
            SetCapabilityInt16(c, CapabilityId2.PixelType, pt, true, correlationId);

            // The feeder is only ever switched on here, never off, so with UseFeeder false the
            // source keeps its own feeder setting.
            if (c.Request.UseFeeder)
            {
                SetCapabilityBool(c, CapabilityId2.FeederEnabled, true, true, correlationId);
            }

            SetCapabilityBool(c, CapabilityId2.DuplexEnabled, c.Request.Duplex, true, correlationId);

            // A positive count must fit in a short, so a value above 32767 throws
            // OverflowException and OpenAsync reports a failure. -1 asks the source for an
            // unlimited number of transfers.
            short pageCount = c.Request.PageCount > 0 ? checked((short)c.Request.PageCount) : (short)(-1);
            SetCapabilityInt16(c, CapabilityId2.XferCount, pageCount, true, correlationId);

            LogBridge.Verbose($"Capabilities negotiated. Dpi={c.Request.ResolutionDpi} Mode={c.Request.PixelMode} Duplex={c.Request.Duplex} Feeder={c.Request.UseFeeder} XferCount={pageCount}", correlationId);
        }


        /// <summary>
        /// Step 3: enable the data source, showing its UI when requested, with the owner window as parent.
        /// The source then reports MSG_XFERREADY through the message loop once images can be delivered.
        /// </summary>
        /// <param name="c">The native context with the loaded DSM and identity structures.</param>
        /// <param name="correlationId">Correlation identifier propagated to every log entry.</param>
        private void EnableSource(TwainSession2 c, string? correlationId)
        {
            // Setting ModalUI to 0 lets the source UI stay open while AcquireInternal keeps
            // pumping messages. The owner handle parents that UI.
            UserInterfaceInfo ui = new UserInterfaceInfo
            {
                ShowUI = (short)(c.Request.ShowUi ? 1 : 0),
                ModalUI = 0,        // FALSE - non-modal
                hParent = c.OwnerHandle
            };

            TwainErrors.ThrowIfError(
                c.DsmUserInterface(ref c.AppId, ref c.SourceId, DataGroup.Control, DataArgType.UserInterface, MessageId.EnableDS, ref ui),
                "Failed to enable TWAIN data source.");

            c.State = TwainState.SourceEnabled;
            LogBridge.Info($"Source enabled. ShowUI={c.Request.ShowUi}", correlationId);
        }


        /// <summary>
        /// Disables the data source (state 5->4)<br/>
        /// then optionally closes the source (state 4->3).<br/>
        /// Rejected calls are logged as warnings, not thrown.
        /// </summary>
        /// <param name="c">The native context with the loaded DSM and identity structures.</param>
        /// <param name="closeSource">Whether to also close the data source in addition to disabling it.</param>
        /// <param name="correlationId">Correlation identifier propagated to every log entry.</param>
        private void DisableSourceIfNeeded(TwainSession2 c, bool closeSource, string? correlationId)
        {
            // The state check makes repeated calls safe. If DisableDS fails the state is left
            // unchanged, so disposal tries the disable again.
            if (c.State >= TwainState.SourceEnabled)
            {
                UserInterfaceInfo ui = default;
                var rc = c.DsmUserInterface(ref c.AppId, ref c.SourceId, DataGroup.Control, DataArgType.UserInterface, MessageId.DisableDS, ref ui);

                if (rc == DsmResult.Success)
                {
                    c.State = TwainState.SourceOpen;
                    LogBridge.Info("Source disabled.", correlationId);
                }
                else
                {
                    LogBridge.Warn($"DisableDS returned rc={rc}.", correlationId);
                }
            }

            if (closeSource && c.State >= TwainState.SourceOpen)
            {
                // The source identity is sent both as the origin of the close and as the data
                // being closed.
                var rc = c.DsmIdentity(ref c.AppId, ref c.SourceId, DataGroup.Control, DataArgType.Identity, MessageId.CloseDS, ref c.SourceId);

                if (rc == DsmResult.Success)
                {
                    c.State = TwainState.DsmOpen;
                    LogBridge.Info("Source closed.", correlationId);
                }
                else
                {
                    LogBridge.Warn($"CloseDS returned rc={rc}.", correlationId);
                }
            }
        }


        /// <summary>
        /// Best-effort cleanup path used when AcquireAsync fails or is cancelled.
        /// Every exception is swallowed so the original root cause propagates to the caller unmasked.
        /// </summary>
        /// <param name="c">The native context with the loaded DSM and identity structures.</param>
        /// <param name="correlationId">Correlation identifier forwarded to the disable call.</param>
        private void TryDisableOnFailure(TwainSession2 c, string? correlationId)
        {
            try
            {
                DisableSourceIfNeeded(c, false, correlationId);
            }
            catch (Exception ex)
            {
                LogBridge.Warn($"TryDisableOnFailure swallowed: {ex.Message}", correlationId);
            }
        }


        /// <summary>
        /// Disposes every Bitmap currently held in <paramref name="pages"/> so partial scans
        /// do not leak native GDI handles when the acquisition aborts mid loop.
        /// </summary>
        /// <param name="pages">Pages accumulated so far in the aborted acquisition.</param>
        private static void DisposePages(List<ScannedPage> pages)
        {
            for (int i = 0; i < pages.Count; i++)
            {
                // Each page is disposed on its own, so one failing image does not stop the rest
                // from being released.
                try { pages[i].Image?.Dispose(); } catch { /* swallowed */ }
            }
            // After clearing, the caller's list is empty, so the same page objects cannot be
            // handed out or disposed twice.
            pages.Clear();
        }


        #endregion


        #region Private methods - Capability helpers


        /// <summary>Sets a BOOL capability using a one-value container.</summary>
        /// <param name="c">The native context with the loaded DSM and identity structures.</param>
        /// <param name="cap">TWAIN capability identifier to set.</param>
        /// <param name="value">Boolean value to wrap inside the container.</param>
        /// <param name="optional">If <see langword="true"/>, failure is logged but not thrown.</param>
        /// <param name="correlationId">Correlation identifier propagated to every log entry.</param>
        private void SetCapabilityBool(TwainSession2 c, CapabilityId2 cap, bool value, bool optional, string? correlationId)
        { SetCapabilityInt16(c, cap, (short)(value ? 1 : 0), optional, correlationId, ValueType.Bool); }


        /// <summary>
        /// Sets an Int16 (or Bool / Uint16) capability by allocating a one-element container handle.
        /// </summary>
        /// <param name="c">The native context with the loaded DSM and identity structures.</param>
        /// <param name="cap">TWAIN capability identifier to set.</param>
        /// <param name="value">Value placed inside the container.</param>
        /// <param name="optional">If <see langword="true"/>, failure is logged but not thrown.</param>
        /// <param name="correlationId">Correlation identifier propagated to every log entry.</param>
        /// <param name="itemType">Item sort for the container; defaults to <c>Int16</c> but can be <c>Bool</c> or <c>Uint16</c>.</param>
        private void SetCapabilityInt16(TwainSession2 c, CapabilityId2 cap, short value, bool optional,
            string? correlationId, ValueType itemType = ValueType.Int16)
        {
            // 5 is the TWAIN one-value container type. The container handle holds the item type
            // and a single value.
            IntPtr hContainer = NativeMarshal.AllocStructPtr(itemType, value);
            try
            {
                CapabilityContainer conv = new CapabilityContainer
                {
                    Cap = (ushort)cap,
                    ConType = 5,
                    hContainer = hContainer,
                };

                DsmResult rc = c.DsmCapability(ref c.AppId, ref c.SourceId, DataGroup.Control, DataArgType.Capability, MessageId.Set, ref conv);

                // Required capabilities throw on any non-Success result. Optional ones raise
                // ScanWarning, and negotiation continues.
                if (!optional)
                {
                    // required capability must succeed
                    TwainErrors.ThrowIfError(rc, $"Failed to set capability {cap}.");
                }
                // it is NOT fatal if the source does not support capability --> but still log the outcome
                else if (rc != DsmResult.Success)
                {
                    LogBridge.Warn($"Optional capability rejected: {cap} rc={rc}", correlationId);
                    ScanWarning?.Invoke(this, new ScanWarningEventArgs(correlationId, Name, $"Optional capability rejected: {cap}"));
                }
                else
                {
                    LogBridge.Info($"Cap set: {cap}={value}", correlationId);
                }
            }
            finally
            {
                GlobalMemory.Free(hContainer);
            }
        }


        /// <summary>Sets a Fix32 capability using a one-value container.</summary>
        /// <param name="c">The native context with the loaded DSM and identity structures.</param>
        /// <param name="cap">TWAIN capability identifier to set.</param>
        /// <param name="value">Value converted to TW_FIX32 before being placed inside the container.</param>
        /// <param name="optional">If <see langword="true"/>, failure is logged but not thrown.</param>
        /// <param name="correlationId">Correlation identifier propagated to every log entry.</param>
        private void SetCapabilityFix32(TwainSession2 c, CapabilityId2 cap, float value, bool optional, string? correlationId)
        {
            // The float is converted to the TWAIN whole-plus-fraction form before being placed in
            // the container.
            IntPtr hContainer = NativeMarshal.AllocStructPtr(ValueType.Fix32, FixedPoint32.FromSingle(value));
            try
            {
                CapabilityContainer conv = new CapabilityContainer
                {
                    Cap = (ushort)cap,
                    ConType = 5,
                    hContainer = hContainer
                };

                DsmResult rc = c.DsmCapability(ref c.AppId, ref c.SourceId, DataGroup.Control, DataArgType.Capability, MessageId.Set, ref conv);

                if (!optional)
                {
                    // required capability must succeed
                    TwainErrors.ThrowIfError(rc, $"Failed to set capability {cap}.");
                }
                // it is NOT fatal if the source does not support capability -->  but still log the outcome
                else if (rc != DsmResult.Success)
                {
                    LogBridge.Warn($"Optional capability rejected: {cap} rc={rc}", correlationId);
                    ScanWarning?.Invoke(this, new ScanWarningEventArgs(correlationId, Name, $"Optional capability rejected: {cap}"));
                }
                else
                {
                    LogBridge.Info($"Cap set: {cap}={value}", correlationId);
                }
            }
            finally
            {
                GlobalMemory.Free(hContainer);
            }
        }


        #endregion


        #region Logging helpers

        /// <summary>Forwards a message to <see cref="LogBridge"/> using a numeric level.</summary>
        /// <param name="text">The text to log.</param>
        /// <param name="lvl">Numeric log level: 1=Trace, 2=Debug, 3=Warn, 4=Info, anything else is verbose.</param>
        private void Log(string text, int lvl = 5)
        {
            // Levels outside 1 to 4, including the default of 5, go to Verbose.
            switch (lvl)
            {
                case 1:
                    LogBridge.Trace(text, null); break;
                case 2:
                    LogBridge.Debug(text, null); break;
                case 3:
                    LogBridge.Warn(text, null); break;
                case 4:
                    LogBridge.Info(text, null); break;
                default:
                    LogBridge.Verbose(text, null); break;
            }
        }

        #endregion


        #region Nested types

        /// <summary>Provider context holding the DSM entry delegates, identities and TWAIN state of one session.</summary>
        internal sealed class TwainSession2 : ProviderContext
        {
            /// <summary>
            /// These are fields, not properties, because the DSM delegates take them by ref and may
            /// write into them, for example during source selection and OpenDS.
            /// </summary>
            public IdentityStruct AppId;
            public IdentityStruct SourceId;

            public TwainHostWindow? HostWindow { get; set; }

            public TwainSession2(ScanRequest request, IntPtr ownerHandle)
            {
                Request = request;
                OwnerHandle = ownerHandle;
            }

            public ScanRequest Request { get; }

            public IntPtr OwnerHandle { get; }

            public DsmInfo? Dsm { get; set; }

            public IntPtr ModuleHandle { get; set; }

            public DsmPtrEntry DsmIntPtr { get; set; }

            public DsmIdentityEntry DsmIdentity { get; set; }

            public DsmCapabilityEntry DsmCapability { get; set; }

            public DsmUserInterfaceEntry DsmUserInterface { get; set; }

            public ProcessCallbackPrimary DsmEvent { get; set; }

            public ProcessCallbackTertiary DsmPendingXfers { get; set; }

            public ProcessCallbackSecondary DsmStatus { get; set; }

            public TwainState State { get; set; }

            public bool SourceSelected { get; set; }

            public override string ProviderName => "DYNAMIC_NATIVE_TWAIN";

            public IntPtrDsmEntry DsmNullDestIntPtr { get; set; }

            public IdentityDsmEntry DsmNullDestIdentity { get; set; }


            /// <summary>
            /// The host window is disposed separately from the native cleanup, and a failure here
            /// is only logged.
            /// </summary>
            protected override void DisposeManaged()
            {
                try
                {
                    HostWindow?.Dispose();
                    HostWindow = null;
                    LogBridge.Info("HostWindow disposed.", null);
                }
                catch (Exception ex)
                {
                    LogBridge.Warn("HostWindow dispose failed: " + ex.Message, null);
                }
            }


            protected override void DisposeNative(bool disposing)
            {
                // Cleanup runs from the most advanced state downward: disable, then close the
                // source, then close the DSM. Each step is attempted even if the previous one
                // threw.
                if (disposing)
                {
                    try
                    {
                        if (State >= TwainState.SourceEnabled)
                        {
                            UserInterfaceInfo ui = default;
                            DsmUserInterface(ref AppId, ref SourceId, DataGroup.Control, DataArgType.UserInterface, MessageId.DisableDS, ref ui);
                            // Unlike DisableSourceIfNeeded, the state moves down here whatever the
                            // call returned, so the next step always runs.
                            State = TwainState.SourceOpen;
                            LogBridge.Info("DisposeNative: source disabled.", null);
                        }
                    }
                    catch (Exception ex)
                    {
                        LogBridge.Warn("DisposeNative DisableDS swallowed: " + ex.Message, null);
                    }

                    try
                    {
                        if (State >= TwainState.SourceOpen)
                        {
                            DsmIdentity(ref AppId, ref SourceId, DataGroup.Control, DataArgType.Identity, MessageId.CloseDS, ref SourceId);
                            State = TwainState.DsmOpen;
                            LogBridge.Info("DisposeNative: source closed.", null);
                        }
                    }
                    catch (Exception ex)
                    {
                        LogBridge.Warn("DisposeNative CloseDS swallowed: " + ex.Message, null);
                    }

                    try
                    {
                        if (State >= TwainState.DsmOpen)
                        {
                            IntPtr parent = OwnerHandle;
                            DsmNullDestIntPtr(ref AppId, IntPtr.Zero, DataGroup.Control, DataArgType.Parent, MessageId.CloseDSM, ref parent);
                            State = TwainState.PreSession;
                            LogBridge.Info("DisposeNative: DSM closed.", null);
                        }
                    }
                    catch (Exception ex)
                    {
                        LogBridge.Warn("DisposeNative CloseDSM swallowed: " + ex.Message, null);
                    }
                }
                else
                {
                    // The TWAIN calls are skipped when finalizing, because the finalizer thread is
                    // not the STA thread that owns the session.
                    LogBridge.Warn("NativeContext finalizer ran — TWAIN cleanup skipped (not on STA). Call Dispose() explicitly.", null);
                }

                // The module is freed on both paths and only after the TWAIN calls, since the
                // delegates point into it. Zeroing the handle makes a second dispose skip the
                // free.
                if (ModuleHandle != IntPtr.Zero)
                {
                    NativeLibraryLoader.FreeLibrary(ModuleHandle);
                    ModuleHandle = IntPtr.Zero;
                }
            }


            /// <summary>
            /// The DSM entry point uses the stdcall convention. These two variants pass the
            /// destination as a raw pointer so that zero can address the DSM itself.
            /// </summary>
            [UnmanagedFunctionPointer(CallingConvention.StdCall)]
            internal delegate DsmResult IntPtrDsmEntry(ref IdentityStruct origin, IntPtr destination, DataGroup group,
                DataArgType argType, MessageId message, ref IntPtr data);

            [UnmanagedFunctionPointer(CallingConvention.StdCall)]
            internal delegate DsmResult IdentityDsmEntry(ref IdentityStruct origin, IntPtr destination, DataGroup group,
                DataArgType argType, MessageId message, ref IdentityStruct data);
        }

        #endregion

    }
}
