/*
 * Exposes a flat native-style API over the managed Passport, Feedback, Updater, CommNative,
 * SubmitUserBehaviorService and AdvertisementService classes. Each entry point takes a CommonSDK
 * pointer that only ConstructSdk uses, turns C strings into managed ones with
 * Marshal.PtrToStringAnsi, and forwards the call. The window, log-feedback, update, product-info,
 * behaviour, activation-app and promotion calls do nothing while g_bInit is false. Native
 * structures are handled as arrays of 32-bit ints. InitProductInfo and InitPromoteInfo set the
 * defaults that UpdateProductInfo and GetPromoteInfo read and write at the same indices. One
 * shared instance is created lazily, and releasing it also clears the init flags.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

internal unsafe partial class Module1
{
    /// <summary>
    /// Unlike SubmitFeedbackWithLogs, this forwards without checking g_bInit and attaches no log
    /// files.
    /// </summary>
    internal static void SubmitFeedback()
    {
        Zenvitor.CommUtilities.Native.Feedback.SubmitFeedback();
    }

    /// <summary>
    /// Returns the pointer unchanged; no field of the object is set.
    /// </summary>
    internal static CommonSDK* ConstructSdk(CommonSDK* sdk)
    {
        return sdk;
    }

    /// <summary>
    /// Only disposes the shared library; unlike ReleaseCommonSDKInstance it frees nothing and
    /// leaves g_instance and the flags as they are.
    /// </summary>
    internal static void DisposeSdk(CommonSDK* sdk)
    {
        Zenvitor.CommUtilities.Native.CommNative.CommonLibDispose();
    }

    internal static void ShowAccountWindow(CommonSDK* sdk)
    {
        if (g_bInit)
        {
            Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowAccountWindow(false);
        }
    }

    internal static void ShowAccountWindow(CommonSDK* sdk, [MarshalAs(UnmanagedType.U1)] bool refresh)
    {
        if (g_bInit)
        {
            Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowAccountWindow(refresh);
        }
    }

    /// <summary>
    /// Uses index 0.
    /// </summary>
    internal static void ShowPurchaseWindow(CommonSDK* sdk, sbyte* sourceFrom)
    {
        ShowPurchaseWindow(sdk, 0, sourceFrom);
    }

    internal static void ShowPurchaseWindow(CommonSDK* sdk, int index, sbyte* sourceFrom)
    {
        if (g_bInit)
        {
            // A null sourceFrom yields a null source, since PtrToStringAnsi returns null for a
            // zero pointer.
            string source = Marshal.PtrToStringAnsi((IntPtr)sourceFrom);
            Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowInternalPurchaseWindow(index, source, "", true);
        }
    }

    internal static void ShowPurchaseWindowEx(CommonSDK* sdk, sbyte* sourceFrom)
    {
        ShowPurchaseWindowEx(sdk, 0, sourceFrom);
    }

    internal static void ShowPurchaseWindowEx(CommonSDK* sdk, int index, sbyte* sourceFrom)
    {
        if (g_bInit)
        {
            string source = Marshal.PtrToStringAnsi((IntPtr)sourceFrom);
            Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowInternalPurchaseWindowEx(index, source, "", true, true, false, true);
        }
    }

    /// <summary>
    /// Not gated by g_bInit; it sets StoreUrl on the value read from CommNative.CommProductInfo,
    /// bypassing UpdateProductInfo.
    /// </summary>
    internal static void SetStoreUrl(CommonSDK* sdk, sbyte* url)
    {
        Zenvitor.CommUtilities.Native.CommProductInfo productInfo = Zenvitor.CommUtilities.Native.CommNative.CommProductInfo;
        productInfo.StoreUrl = Marshal.PtrToStringAnsi((IntPtr)url);
    }

    /// <summary>
    /// Reads a std::basic_string as raw memory and copies its characters into a new null-terminated
    /// AllocateMemory block, which the caller then owns.
    /// </summary>
    internal static sbyte* DuplicateString(std.basic_string* str)
    {
        // Byte 16 holds the character count and byte 20 the capacity, a 32-bit layout with 4-byte
        // pointers.
        int length = *(int*)((byte*)str + 16);
        sbyte* copy = (sbyte*)AllocateMemory((uint)(length + 1));
        // With a capacity of 16 or more, the first 4 bytes point to the characters; otherwise the
        // characters sit inline. For example, length 5 with capacity 15 reads inline, while length
        // 40 with capacity 47 follows the pointer.
        sbyte* data = (uint)(*(int*)((byte*)str + 20)) >= 16u ? (sbyte*)*(int*)str : (sbyte*)str;
        memmove(copy, data, (uint)length);
        // The block is length + 1 bytes long, so an empty string yields a single zero byte.
        copy[length] = 0;
        return copy;
    }

    internal static void ShowActivationWindow(CommonSDK* sdk)
    {
        if (g_bInit)
        {
            Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowActiveWindow();
        }
    }

    /// <summary>
    /// Returns 1 only when Passport reports the window was shown, and 0 when not initialised.
    /// </summary>
    internal static int ShowLimitedWindow(CommonSDK* sdk, sbyte** limitContents, int count)
    {
        bool shown = false;
        if (g_bInit)
        {
            // A count of 0 gives an empty list; a negative count makes the List constructor throw
            // ArgumentOutOfRangeException.
            List<string> contents = new List<string>(count);
            for (int i = 0; i < count; i++)
            {
                contents.Add(Marshal.PtrToStringAnsi((IntPtr)limitContents[i]));
            }
            // The contents go to InitLimited before the window is shown, with no completion
            // callback.
            Zenvitor.CommUtilities.Native.Passport.Passport.Instance.InitLimited(contents);
            shown = Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLimitedWindow(true, (Action)null);
        }
        return shown ? 1 : 0;
    }

    internal static void SubmitFeedbackWithLogs(CommonSDK* sdk, sbyte** filePaths, int count)
    {
        if (g_bInit)
        {
            for (int i = 0; i < count; i++)
            {
                // Each path is added with the flag false, in array order, before the single
                // submit.
                Zenvitor.CommUtilities.Native.Feedback.AddLogFile(Marshal.PtrToStringAnsi((IntPtr)filePaths[i]), false);
            }
            Zenvitor.CommUtilities.Native.Feedback.SubmitFeedback();
        }
    }

    internal static void CheckForUpdates(CommonSDK* sdk)
    {
        if (g_bInit)
        {
            Zenvitor.CommUtilities.Native.Updater.Check();
        }
    }

    internal static void CheckForUpdatesSilently(CommonSDK* sdk)
    {
        if (g_bInit)
        {
            Zenvitor.CommUtilities.Native.Updater.CheckSilent();
        }
    }

    internal static void UpdateProductInfo(CommonSDK* sdk, sbyte* lang, ProductInfo* info)
    {
        if (!g_bInit)
        {
            return;
        }
        string language = Marshal.PtrToStringAnsi((IntPtr)lang);
        int* fields = (int*)info;
        // When all seven are zero, only the language is updated and UpdateProductInfo is not
        // called.
        if (fields[0] == 0 && fields[1] == 0 && fields[5] == 0 && fields[4] == 0 && fields[3] == 0 && fields[2] == 0 && fields[6] == 0)
        {
            Zenvitor.CommUtilities.Native.CommNative.UpdateLanguage(language, true);
            return;
        }
        // Starting from a fresh object leaves unset fields at their defaults; with only index 2
        // set, just StoreUrl is filled.
        Zenvitor.CommUtilities.Native.CommProductInfo productInfo = new Zenvitor.CommUtilities.Native.CommProductInfo();
        if (fields[0] != 0)
        {
            productInfo.HomeUrl = Marshal.PtrToStringAnsi((IntPtr)fields[0]);
        }
        if (fields[1] != 0)
        {
            productInfo.ProductUrl = Marshal.PtrToStringAnsi((IntPtr)fields[1]);
        }
        if (fields[5] != 0)
        {
            productInfo.ForumUrl = Marshal.PtrToStringAnsi((IntPtr)fields[5]);
        }
        if (fields[4] != 0)
        {
            productInfo.FAQUrl = Marshal.PtrToStringAnsi((IntPtr)fields[4]);
        }
        if (fields[3] != 0)
        {
            productInfo.SupportUrl = Marshal.PtrToStringAnsi((IntPtr)fields[3]);
        }
        if (fields[2] != 0)
        {
            productInfo.StoreUrl = Marshal.PtrToStringAnsi((IntPtr)fields[2]);
        }
        if (fields[6] != 0)
        {
            productInfo.CopyRight = Marshal.PtrToStringAnsi((IntPtr)fields[6]);
        }
        Zenvitor.CommUtilities.Native.CommNative.UpdateProductInfo(productInfo, language, "");
    }

    internal static void SubmitUserBehavior(CommonSDK* sdk, sbyte* behaviorData)
    {
        if (g_bInit)
        {
            string data = Marshal.PtrToStringAnsi((IntPtr)behaviorData);
            string empty = "";
            Zenvitor.CommUtilities.Native.SubmitUserBehaviorService.SubmitUserBehaviorData(data, empty, empty);
        }
    }

    /// <summary>
    /// Not gated; the int handle is widened to IntPtr.
    /// </summary>
    internal static void SetParentWindow(CommonSDK* sdk, int parentWinHandle)
    {
        Zenvitor.CommUtilities.Native.CommNative.UpdateWindowHandle((IntPtr)parentWinHandle);
    }

    /// <summary>
    /// Reads UTF-16 up to the first null; a null iconPath gives an empty string.
    /// </summary>
    internal static void SetWindowIcon(CommonSDK* sdk, char* iconPath)
    {
        Zenvitor.CommUtilities.Native.CommNative.UpdateWindowIcon(new string(iconPath));
    }

    internal static void RunActivationApp(CommonSDK* sdk)
    {
        if (g_bInit)
        {
            Zenvitor.CommUtilities.Native.AdvertisementService.RunActiveExeAsync();
        }
    }

    /// <summary>
    /// The result is reset first, so it keeps its defaults when not initialised or when Passport
    /// returns null.
    /// </summary>
    internal static PromoteInfo* GetPromoteInfo(CommonSDK* sdk, PromoteInfo* result, [MarshalAs(UnmanagedType.U1)] bool refresh, [MarshalAs(UnmanagedType.U1)] bool checkVipFirst)
    {
        InitPromoteInfo(result);
        if (g_bInit)
        {
            Zenvitor.CommUtilities.Native.PromoteInfo promote = Zenvitor.CommUtilities.Native.Passport.Passport.Instance.GetPromoteInfo(refresh, checkVipFirst);
            if (promote != null)
            {
                int* fields = (int*)result;
                // Each string is a new StringToHGlobalAnsi allocation that is never freed here, so
                // the caller owns it; a null string stores 0.
                fields[0] = (int)Marshal.StringToHGlobalAnsi(promote.id);
                fields[1] = (int)Marshal.StringToHGlobalAnsi(promote.name);
                fields[2] = promote.pro_id;
                fields[3] = promote.Status;
                fields[4] = promote.countdown_switch;
                fields[5] = (int)Marshal.StringToHGlobalAnsi(promote.language);
                fields[6] = (int)Marshal.StringToHGlobalAnsi(promote.title);
                fields[7] = (int)Marshal.StringToHGlobalAnsi(promote.subtitle);
                fields[8] = (int)Marshal.StringToHGlobalAnsi(promote.image_url_default);
                fields[9] = (int)Marshal.StringToHGlobalAnsi(promote.image_url_back);
                fields[10] = promote.end_time;
                fields[11] = promote.start_time;
            }
        }
        return result;
    }

    /// <summary>
    /// Allocates a 1-byte object on the first call and returns that same pointer afterwards; it
    /// takes no lock and does not set g_bInit.
    /// </summary>
    internal static CommonSDK* GetCommonSDKInstance()
    {
        if (g_instance == null)
        {
            g_instance = (CommonSDK*)@new(1u);
        }
        return g_instance;
    }

    internal static void ReleaseCommonSDKInstance()
    {
        CommonSDK* instance = g_instance;
        if (instance != null)
        {
            // The library is disposed before the object is deleted with the same size 1 it was
            // created with.
            Zenvitor.CommUtilities.Native.CommNative.CommonLibDispose();
            delete(instance, 1u);
        }
        // The globals are reset even when no instance existed, so a second call only clears the
        // flags again.
        g_instance = null;
        g_OnChangedAccountInfoCallback = null;
        g_bInit = false;
        g_bPassportInfoLoaded = false;
    }

    internal static AccountInfo* InitAccountInfo(AccountInfo* info, int isLogin, int isActive, sbyte* userEmail, sbyte* userNickName, sbyte* avatarUrl, sbyte* identityToken, sbyte* apiToken, sbyte* uid, int quota, int candy, int limit)
    {
        int* fields = (int*)info;
        // isActive goes to index 0 and isLogin to index 1, the reverse of the parameter order.
        fields[0] = isActive;
        fields[1] = isLogin;
        // Pointer values are stored as given, not copies of the text, so the strings must outlive
        // the structure.
        fields[2] = (int)userEmail;
        fields[3] = (int)userNickName;
        fields[4] = (int)avatarUrl;
        fields[5] = (int)identityToken;
        fields[6] = (int)apiToken;
        fields[7] = (int)uid;
        fields[8] = quota;
        fields[9] = candy;
        fields[10] = limit;
        return info;
    }

    internal static ProductInfo* InitProductInfo(ProductInfo* info)
    {
        int* fields = (int*)info;
        for (int i = 0; i < 7; i++)
        {
            fields[i] = 0;
        }
        return info;
    }

    /// <summary>
    /// AppInfo starts with the seven ProductInfo fields. Index 7 and indices 9–14 are set to 0,
    /// while index 8 and indices 15–18 are set to -1, giving 19 ints in all.
    /// </summary>
    internal static AppInfo* InitAppInfo(AppInfo* info)
    {
        InitProductInfo((ProductInfo*)info);
        int* fields = (int*)info;
        fields[7] = 0;
        fields[8] = -1;
        for (int i = 9; i <= 14; i++)
        {
            fields[i] = 0;
        }
        for (int i = 15; i <= 18; i++)
        {
            fields[i] = -1;
        }
        return info;
    }

    /// <summary>
    /// The string slots (0, 1 and 5–9) start at 0, and the numeric slots (2–4, 10 and 11) start at
    /// -1, matching what GetPromoteInfo writes.
    /// </summary>
    internal static PromoteInfo* InitPromoteInfo(PromoteInfo* info)
    {
        int* fields = (int*)info;
        fields[0] = 0;
        fields[1] = 0;
        fields[2] = -1;
        fields[3] = -1;
        fields[4] = -1;
        for (int i = 5; i <= 9; i++)
        {
            fields[i] = 0;
        }
        fields[10] = -1;
        fields[11] = -1;
        return info;
    }
}
