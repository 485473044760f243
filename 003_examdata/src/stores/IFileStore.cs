/*
 * Declares a store of attachment items keyed by uint IDs, with adding, lookup, update, removal,
 * thumbnails, summaries by type, and loading from or writing to a binary file.
 */
#region

using System.Collections.Generic;
using System.Drawing;
using examdata.client.examProperties;

#endregion

namespace stores {
    public interface IFileStore {
        AttachmentItem addFile(AttachmentItem item);
        AttachmentItem getFileByID(uint iID);
        uint[] GetKeys();
        List<Image> GetThumbnails(uint[] IDS);
        Dictionary<uint, string> GetSummaryXMLOfType(int type);
        void updateFile(uint iID, AttachmentItem attachmentItem);
        void PopulateFromBinFile(string szFileName);
        void createBinaryFileFromAttachments(List<uint> ids, string szFilePath);
        bool removeFile(uint p);
    }
}
