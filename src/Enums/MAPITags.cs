namespace CrmSynchAddIn
{
    /// <summary>
    /// MAPI property types and tags that Connect ORs with named-property ids. In the add-in's root
    /// namespace, so Connect reads them unqualified.
    /// </summary>
    public enum MAPITags
    {
        PT_I2 = 0x0002,
        PT_BOOLEAN = 0x000B,
        PT_STRING8 = 0x001E,
        PT_SYSTIME = 0x0040,
        PT_BINARY = 0x0102,
        PR_ENTRYID = 0x0FFF0102
    }
}
