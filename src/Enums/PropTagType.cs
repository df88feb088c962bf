namespace CrmSynchAddIn.Enums
{
    /// <summary>
    /// MAPI property types (the low 16 bits of a property tag), as Utils.GetRowValue switches on them.
    /// </summary>
    public enum PropTagType
    {
        PT_I2 = 0x0002,
        PT_LONG = 0x0003,
        PT_DOUBLE = 0x0005,
        PT_ERROR = 0x000A,
        PT_BOOLEAN = 0x000B,
        PT_I8 = 0x0014,
        PT_STRING8 = 0x001E,
        PT_UNICODE = 0x001F,
        PT_SYSTIME = 0x0040,
        PT_BINARY = 0x0102
    }
}
