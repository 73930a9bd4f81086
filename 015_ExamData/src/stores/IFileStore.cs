/*
 * Contract for an attachment store keyed by uint IDs: add, fetch, update and remove attachments,
 * list keys, get thumbnails and summary XML by type, and load or write binary attachment files.
 */
using System.Collections.Generic;
using examdata.client.examProperties;
using System.Drawing;

namespace stores
{
    public interface IFileStore
    {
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
