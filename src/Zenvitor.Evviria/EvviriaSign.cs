using System;
using System.Runtime.InteropServices;

using log4net;

namespace Zenvitor.Evviria
{
    public enum EvviriaCompanyRole
    {
        EVVIRIA_COMPANY_ROLE_MEMBER = 0,//成员
        EVVIRIA_COMPANY_ROLE_ADMIN,//管理员
        EVVIRIA_COMPANY_ROLE_NORAML,//普通用户
        EVVIRIA_COMPANY_ROLE_HR,//HR		
        EVVIRIA_COMPANY_ROLE_GUEST,//访客
    };

    /// <summary>
    /// Structs marshal sequentially by default, so field order fixes the layout and must not be
    /// rearranged.
    /// </summary>
    public struct EvviriaInitInfo
    {
        public string productId;							//产品ID
        public string productName;							//产品名字
        public string productVersion;						//产品版本
        public string licenseProductId;					//授权产品ID，如果属于跨平台，则该字段为null
        public string licenseProductVersion;				//授权产品版本，如果属于跨平台，则该字段为null
        public string evviriaUuid;							//产品用户唯一标识
        public string agent;								//来源: 可以为空
        public IntPtr hwnd;								//主窗体指针
        public EvviriaLoginType loginType;					//登录类型
        /// <summary>
        /// Marshalled as a single byte rather than the default four-byte BOOL, so the native side
        /// sees a one-byte bool here and in showBindDlg.
        /// </summary>
        [MarshalAs(UnmanagedType.I1)]
        public bool showLicense;			//是否需要显示授权文件包含按钮
        [MarshalAs(UnmanagedType.I1)]
        public bool showBindDlg;			//是否需要显示绑定按钮
    }

    public enum EvviriaLoginState
    {
        EVVIRIA_LOGIN_STATE_LOGOUT = 0,							// 注销。
        EVVIRIA_LOGIN_STATE_LOGIN,									// 继续上次登录。
        EVVIRIA_LOGIN_STATE_SWITCH_LOGIN,							// 切换登录（将会重新登录）。
    };

    /// <summary>
    /// Values count up from zero in declaration order, so inserting or reordering members changes
    /// the numbers of every later member.
    /// </summary>
    public enum EvviriaLoginType
    {
        EVVIRIA_LOGIN_TYPE_CODE = 0,						//验证码登录
        EVVIRIA_LOGIN_TYPE_WECHAT,							//微信登录
        EVVIRIA_LOGIN_TYPE_PASSWORD,						//密码登录
        EVVIRIA_LOGIN_TYPE_QQ,								//QQ登录
        EVVIRIA_LOGIN_TYPE_EVVIRIA,
        EVVIRIA_LOGIN_TYPE_WEIBO							//微博登录
    };

    public struct EvviriaUserInfoDlgParam
    {
        public IntPtr hwnd;
        public int x;
        public int y;
        /// <summary>
        /// Points to a block of nCount permission IDs, and the two must be kept in step.
        /// </summary>
        public IntPtr permissionIds;
        public int nCount;
        /// <summary>
        /// Has no MarshalAs, so unlike the flags in EvviriaInitInfo it marshals with the default
        /// four-byte BOOL size.
        /// </summary>
        public bool bShowPermission;
        public string usercenterUrl;
        public string buyUrl;
        public string privilegesUrl;
        public string buyUpdateUrl;
    }
}
