Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Zenvitor.CommUtilities
Public Class IconHelper
    ''' <summary>
    ''' 获取icon
    ''' </summary>
    ''' <param name="lpszFile">文件路径</param>
    ''' <param name="nIconIndex">第一个被提取图标的索引</param>
    ''' <param name="cxIcon">icon图像宽度,为0或预期大小的宽度</param>
    ''' <param name="cyIcon">icon图像高度,为0或预期大小的高度</param>
    ''' <param name="phicon">获取的图标数据</param>
    ''' <param name="piconid">资源中图标的ID</param>
    ''' <param name="nIcons">要提取的图标的个数</param>
    ''' <param name="flags">LR_DEFAULTCOLOR LR_MONOCHROME</param>
    <DllImport("User32.dll")>
    Public Shared Function PrivateExtractIcons(lpszFile As String, nIconIndex As Int32, cxIcon As Int32, cyIcon As Int32, phicon As IntPtr(), piconid As Int32(), nIcons As Int32, flags As Int32) As Int32
    End Function

    ''' <summary>
    ''' 释放icon数据
    ''' </summary>
    ''' <param name="hIcon">被释放的图标句柄</param>
    <DllImport("User32.dll")>
    Public Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' 将exe的icon保存成图片
    ''' </summary>
    ''' <param name="exePath">EXE路径</param>
    ''' <param name="iconPath">保存的icon图片路径</param>
    Public Shared Sub SaveIcon(exePath As String, iconPath As String)
        '获取icon
        Dim count = PrivateExtractIcons(exePath, 0, 0, 0, Nothing, Nothing, 0, 0)
        ' The first call, with no arrays and zero icons requested, only returns how many icons the
        ' file holds. A bound of count - 1 gives count slots, so count 3 yields indices 0 to 2.
        ' A file without icons, or one that cannot be read, gives 0: there is no icon to save.
        If count <= 0 Then Return
        Dim icos = New IntPtr(count - 1) {}
        Dim nIcons = New Int32(count - 1) {}
        ' Every icon is extracted, scaled to 256×256, but only the first is used.
        PrivateExtractIcons(exePath, 0, 256, 256, icos, nIcons, count, 0)

        ' Icon.FromHandle does not own the handle, so disposing it leaves the handle open for the
        ' DestroyIcon call below.
        Try
            Using ico = Icon.FromHandle(icos(0)), bmpLittle = ico.ToBitmap()
                bmpLittle.Save(iconPath, ImageFormat.Png)
            End Using
        Finally
            '释放
            For Each h In icos
                If h <> IntPtr.Zero Then DestroyIcon(h)
            Next
        End Try
    End Sub
End Class
End Namespace
