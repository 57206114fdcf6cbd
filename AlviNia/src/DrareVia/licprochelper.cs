/*
 * Holds three static boolean flags; only the first keeps a separate value per thread.
 */
using System;
using Microsoft.VisualBasic;
namespace DrareVia
{
  internal static class licprochelper
  {
    /// <summary>
    /// Each thread starts with its own copy set to false.
    /// </summary>
    [ThreadStatic]
    public static bool IsBlacklistLock;
    public static bool RemovekeyLock;
    public static bool IsWhitelistLock;
  }
}
