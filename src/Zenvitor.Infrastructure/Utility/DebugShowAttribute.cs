/*
 * Defines a marker attribute for debug display that holds only a hiding flag and has no logic of
 * its own.
 */
using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Infrastructure.Utility
{
  /// <summary>
  /// Can be applied only to properties.
  /// </summary>
  [Serializable, AttributeUsage(AttributeTargets.Property),
  ComVisible(true)]
  public sealed class DebugShowAttribute : Attribute
    {
        /// <summary>
        /// 值是否可见,true只显示属性，不显示值
        /// </summary>
        public bool IsHidden { get; set; }
    }
}
