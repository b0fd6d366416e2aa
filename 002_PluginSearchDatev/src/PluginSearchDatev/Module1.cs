/*
 * Declares only static fields, so every part of Module1 shares a single copy of each value.
 */
using IlinkDatevLink;

namespace PluginSearchDatev
{
    internal unsafe partial class Module1
    {
        internal static Progress progress1;
        internal static int value1;
        internal static Progress progress2;
        internal static int value2;
        internal static Progress progress3;
        internal static bool flag;
        internal static Progress progress4;
        /// <summary>
        /// This and __onexitbegin_app_domain point to slots of parameterless void function
        /// pointers, usable only in the class's unsafe context.
        /// </summary>
        internal static delegate*<void>* __onexitend_app_domain;
        internal static void* dataPointer;
        internal static int value3;
        internal static uint __exit_list_size_app_domain;
        internal static delegate*<void>* __onexitbegin_app_domain;
    }
}
