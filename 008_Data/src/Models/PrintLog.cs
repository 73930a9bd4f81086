/*
 * Holds one print log row: who printed which document on which printer, with colour, copies, pages
 * and paper size, keyed by Id and CommonId. ColourMono is text, while PaperSize is a plain number.
 */
using System;
using Definitions;

namespace Data.Models
{
    public class PrintLog : IEntity, ICommonIdEntity
    {
        public long Id { get; set; }
        public string Host { get; set; }
        public string User { get; set; }
        public string DocumentTitle { get; set; }
        public string Printer { get; set; }
        public string ColourMono { get; set; }
        public long Copies { get; set; }
        public long Pages { get; set; }
        public long PaperSize { get; set; }
        public long CommonId { get; set; }
        public DateTime Time { get; set; }
    }
}
