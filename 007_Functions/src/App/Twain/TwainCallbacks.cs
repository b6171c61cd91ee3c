/*
 * Declares three StdCall callback delegate shapes for native code to invoke. They share origin,
 * destination, data group, argument type and message parameters, and differ only in the struct
 * passed by reference last. The file also holds a status enum with explicit values and a string
 * scoring interface.
 */
using System.Runtime.InteropServices;
using App.ConcurrencyDemo;

namespace App.Twain;

/// <summary>
/// StdCall makes the marshalled function pointer match the native convention. The delegate instance
/// must stay referenced for as long as native code keeps the pointer.
/// </summary>
[UnmanagedFunctionPointer(CallingConvention.StdCall)]
internal delegate DsmResult ProcessCallbackPrimary(
    ref IdentityStruct origin,
    ref IdentityStruct destination,
    DataGroup dataGroup,
    DataArgType dataArgType,
    MessageId message,
    ref EventBuffer data);

[UnmanagedFunctionPointer(CallingConvention.StdCall)]
internal delegate DsmResult ProcessCallbackSecondary(
    ref IdentityStruct origin,
    ref IdentityStruct destination,
    DataGroup dataGroup,
    DataArgType dataArgType,
    MessageId message,
    ref StatusInfo data);

[UnmanagedFunctionPointer(CallingConvention.StdCall)]
internal delegate DsmResult ProcessCallbackTertiary(
    ref IdentityStruct origin,
    ref IdentityStruct destination,
    DataGroup dataGroup,
    DataArgType dataArgType,
    MessageId message,
    ref PendingTransfers data);

internal enum TraceStatus
{
    Traced = 0,
    NotRun = 1,
    Disabled = 2,
    OutOfScope = 3,
    Stale = 4
}

internal interface IStringSimilarity
{
    float Score(string first, string second);
}
