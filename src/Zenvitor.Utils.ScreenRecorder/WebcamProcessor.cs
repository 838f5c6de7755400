/*
 * Keeps a registry of webcam devices whose preview is running, keyed by device index, so that
 * starting a preview on an index first stops whatever device is registered there. The shared
 * dictionary is only read or changed inside a lock on one object, while the device preview calls
 * run outside it. Clear walks the devices listed in RecordEnv and stops each one whose index is
 * registered.
 */
using System;
using System.Collections.Generic;

using Zenvitor.Utils.Record;
using log4net;

namespace Zenvitor.Utils.ScreenRecorder
{
    public static class WebcamProcessor
    {
        private static ILog log = LogManager.GetLogger(typeof(WebcamProcessor));
        /// <summary>
        /// Maps a device index to the device whose preview was started; an entry is added only
        /// after PreviewStart returns without throwing.
        /// </summary>
        private static Dictionary<int, WebCamDevice> runningWebcams = new Dictionary<int, WebCamDevice>();
        private static object webcamMutexObj = new object();

        public static void StartWebcamDevicePreview(WebCamDevice device)
        {
            if (device == null)
                return;

            WebCamDevice d = null;
            lock (webcamMutexObj)
            {
                if (runningWebcams.ContainsKey(device.Index))
                {
                    d = runningWebcams[device.Index];
                }
            }
            if (d != null)
            {
                // Stopping the earlier device also removes its entry, so the Add below does not
                // meet the index already taken.
                StopWebcamDevicePreview(d);
            }

            try
            {
                device.PreviewStart(false);
                lock (webcamMutexObj)
                {
                    // Dictionary.Add throws on a duplicate index, and that exception is caught and
                    // logged below as a start failure.
                    runningWebcams.Add(device.Index, device);
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("{0}, {1}, {2}", "WebcamProcessor",  "StartWebcamDevicePreview",
                    string.Format("Failed to start webcam device, {0}, {1}, {2}.", device.Name, device.Index, ex.Message));
            }
        }

        public static void StopWebcamDevicePreview(WebCamDevice device)
        {
            if (device == null)
                return;

            try
            {
                device.PreviewStop();
                // The entry is removed only if PreviewStop succeeds; a stop that throws leaves the
                // device registered.
                lock (webcamMutexObj)
                {
                    runningWebcams.Remove(device.Index);
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("{0}, {1}, {2}",
                    "WebcamProcessor", "StopWebcamDevicePreview",
                    string.Format("Failed to stop webcam device, {0}, {1}, {2}.", device.Name, device.Index,ex.Message));
            }

        }

        public static void Clear()
        {
            foreach (WebCamDevice device in RecordEnv.WebCamDevices)
            {
                if (device != null)
                {
                    bool bFind = false;
                    lock (webcamMutexObj)
                    {
                        // Matching is by index only, so the listed device with that index is the
                        // one passed to the stop call.
                        if (runningWebcams.ContainsKey(device.Index))
                        {
                            bFind = true;
                        }
                    }

                    if (bFind)
                    {
                        StopWebcamDevicePreview(device);
                    }
                }
            }
        }
    }
}
