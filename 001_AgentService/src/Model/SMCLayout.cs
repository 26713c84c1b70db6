using Agent_Service.Enumeration;

namespace Agent_Service.Model
{
    /// <summary>
    /// Where a field lies on the card: the applet, its data block and the block's version, then the
    /// field's offset and size in that block. Without a field it names one block of the card.
    /// </summary>
    internal class SMCLayout
    {
        internal AppletType applet { get; private set; }
        internal BlockIDType blockID { get; private set; }
        internal ushort blockVersion { get; private set; }
        internal SMCFieldType fieldID { get; private set; }
        internal int offset { get; private set; }
        internal int size { get; private set; }

        internal SMCLayout(AppletType applet, BlockIDType blockID, ushort blockVersion)
        {
            this.applet = applet;
            this.blockID = blockID;
            this.blockVersion = blockVersion;
        }

        /// <param name="isPublic">true for a block that is read without the holder's verify</param>
        internal SMCLayout(AppletType applet, BlockIDType blockID, ushort blockVersion, SMCFieldType fieldID, int offset, int size, bool isPublic)
            : this(applet, blockID, blockVersion)
        {
            this.fieldID = fieldID;
            this.offset = offset;
            this.size = size;
        }
    }
}
