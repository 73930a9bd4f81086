/*
 * Numeric codes for file, image and any-kind attachments.
 */
namespace examdata.client.examProperties
{
    public enum AttachmentType
    {
        FILE = 3,
        IMAGE = 4,
        ANY = 5};
}
