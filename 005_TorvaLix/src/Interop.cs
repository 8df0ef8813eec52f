/*
 * Declares two enums with fixed GUIDs for interop: a fiscal state and a protocol type.
 */
namespace TorvaLix
{
    using System.Runtime.InteropServices;


    [Guid("F0D4971A-9CA5-4362-B553-CAF0F18AB8C6")]
    public enum TxFiscalState
    {
        /// <summary>
        /// Values are implicit, counting from 0 in declaration order, so reordering changes them.
        /// </summary>
        EFP_S_Close,
        EFP_S_Idle,
        EFP_S_Busy,
    }

    [Guid("AF63F51A-472E-49EB-8F8B-CF32D4B08607")]
    public enum TxProtocolType
    {
        protocol_Compatible,
        protocol_Extended,
    }
}
