/*
 * Writes a workflow trace report as an A4 PDF: a centred title block, then one section for each
 * workflow-start message in the message repository. CreateFileWorkFlow drives the whole run. For
 * each start message it derives a numbered prefix and gathers the info messages that share the
 * message's group and task number. It then passes them to CreateParagraphTaskGroup, which formats
 * each line through CreateChunkTaskItem and cleans the heading with TrimTitleText. The fonts are
 * static fields shared by every call.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using iTextSharp;
using iTextSharp.text;
using iTextSharp.text.pdf;

using daltaRa.Common;

namespace daltaRa.Workflow
{
    public class PdfFile
    {
        #region Constructors
        #endregion

        #region Public Methods
        /// <summary>
        /// The repository queries below are deferred LINQ, so each loop pass and each
        /// IsMultiGroupTask call scans MsgRepo again. Sections appear in the order the start
        /// messages sit in the repository.
        /// </summary>
        public static void CreateFileWorkFlow(string filename, string title, string createDate, wfMessageRepository MsgRepo)
        {
            Document _doc = new Document(PageSize.A4, 20, 20, 30, 30);
            IEnumerable<string> _summarys = MsgRepo.Where(x => x.MessageID == EnumMessageID.TraceSummary).Select(x => x.Message);
            IEnumerable<wfMessageEventArgs> _workflows = MsgRepo.Where(x => x.MessageID == EnumMessageID.TraceWorkflowStart);
        
            // FileMode.Create replaces any existing file at filename.
            using (FileStream file = new FileStream(filename, FileMode.Create))
            {
                // The writer has to be bound to the document before Open, or nothing added to the
                // document reaches the stream.
                PdfWriter.GetInstance(_doc, file);
                _doc.Open();
                _doc.Add(CreateParagraphTitle(title, createDate));
                foreach (var info in _workflows)
                {
                    int taskNo = info.TaskNo;
                    // GroupNo is zero-based while the printed prefix starts at 1, so group 0
                    // prints as "1".
                    int groupIndex = info.GroupNo + 1;
                    string prefix = "";
                    // When the group holds two or more distinct task numbers, the suffix from
                    // CommonMethods.NumToAphabet(taskNo) tells its sections apart. A group with a
                    // single task gets the bare number.
                    if (IsMultiGroupTask(_workflows, info.GroupNo))
                    {
                        prefix = groupIndex.ToString() + CommonMethods.NumToAphabet(taskNo);
                    }
                    else
                    {
                        prefix = groupIndex.ToString();
                    }

                    // Only TraceInfo messages with the same group and task number go under this
                    // heading, kept in repository order. If there are none, the heading stands
                    // with no lines.
                    IEnumerable<string> _items = MsgRepo.Where(x => x.MessageID == EnumMessageID.TraceInfo && x.GroupNo == info.GroupNo && x.TaskNo == taskNo).Select(x => x.Message);
                    Paragraph para = CreateParagraphTaskGroup(prefix, info.Message, _items);
                    _doc.Add(para);
                }
                // Closing the document writes the remaining PDF content to the stream, so it has
                // to come before the stream is closed.
                _doc.Close();
                file.Close();
            }
        }

        /// <summary>
        /// True when the start messages for groupNo carry more than one distinct TaskNo. Repeated
        /// task numbers count once.
        /// </summary>
        private static bool IsMultiGroupTask(IEnumerable<wfMessageEventArgs> args, int groupNo)
        {
            return args.Where(x => x.GroupNo == groupNo)
                       .Select(x => x.TaskNo)
                       .Distinct()
                       .Count() > 1;
        }


        #endregion

        #region Private Methods

        /// <summary>
        /// The title is on one line and the creation date on the next, both centred, with 20 points
        /// of space before the first task section.
        /// </summary>
        private static Paragraph CreateParagraphTitle(string title, string createDate)
        {
            Font fontTitle = new Font(Font.HELVETICA, 14, Font.BOLD, BaseColor.Black);
            Font fontDate = new Font(Font.HELVETICA, 12, Font.BOLD, BaseColor.Black);
            Chunk chunkTitle = new Chunk(title + "\n", fontTitle);
            Chunk chunkDate = new Chunk("Created Date: " + createDate + "\n", fontDate);
        
            Paragraph para = new Paragraph(chunkTitle);
            para.Add(chunkDate);
            para.Alignment = Element.ALIGN_CENTER;
            para.SpacingAfter = 20;
            return para;
        }

        /// <summary>
        /// Builds a "Summary" heading in the shared title font, followed by one 12-point line per
        /// string. An empty sequence yields the heading alone.
        /// </summary>
        private static Paragraph CreateParagraphSummary(IEnumerable<string> summarys)
        {
            Font fontItem = new Font(Font.HELVETICA, 12, Font.NORMAL, BaseColor.Black);

            Chunk chunkTitle = new Chunk("Summary\n");
            chunkTitle.Font = _fontParagraphTitle;
            Paragraph para = new Paragraph();
            para.Add(chunkTitle);
        
            foreach (string s in summarys)
            {
                Chunk chunk = new Chunk(s + "\n", fontItem);
                para.Add(chunk);
            }
            para.SpacingAfter = 20;
            return para;
        }

        /// <summary>
        /// The heading is the prefix, a space and the trimmed title, underlined in the orange title
        /// font. For example, prefix "2" with "Starting task 'Mix'" gives "2 Mix". Each item then
        /// adds one line below it.
        /// </summary>
        private static Paragraph CreateParagraphTaskGroup(string prefix, string title, IEnumerable<string> items)
        {
            title = prefix + " " + TrimTitleText(title);
            Chunk chunkTitle = new Chunk(title + "\n");
            chunkTitle.Font = _fontParagraphTitle;
            chunkTitle.SetUnderline(0.1f, -0.2f);

            Paragraph para = new Paragraph(chunkTitle);
            foreach (var item in items)
            {
                Chunk chunk = CreateChunkTaskItem(item);
                para.Add(chunk);
            }
            para.SpacingAfter = 20;
            return para;
        }

        /// <summary>
        /// Lines tagged /info/ or /endtask/ lose the tag, are indented three spaces and use the
        /// 9-point font, so "/info/Tray done" becomes "   Tray done". Any other line keeps its text
        /// in the 11-point font. Replace drops every occurrence of the tag, not only the leading
        /// one.
        /// </summary>
        private static Chunk CreateChunkTaskItem(string str)
        {
            Chunk chunkItem;
 
            if (str.StartsWith("/info/")) 
            {
                string tt = str.Replace("/info/", "");
                tt = string.Format("   {0}\n", tt);
                chunkItem = new Chunk(tt, _fontChunk2);
            }
            else if (str.StartsWith("/endtask/"))
            {
                string tt = str.Replace("/endtask/", "");
                tt = string.Format("   {0}\n", tt);
                chunkItem = new Chunk(tt, _fontChunk2);
            }
            else 
            {
                chunkItem = new Chunk(str + "\n", _fontChunk1);
            }

            return chunkItem;
        }


        /// <summary>
        /// Workflow message text is passed through, so it has abit of a hack coding !!!
        /// </summary>
        private static string TrimTitleText(string str)
        {
            // Only a title that begins with "Starting task" and ends in a quote is changed. For
            // "Starting task 'Pick'", the phrase is removed and the surrounding spaces and quotes
            // are trimmed, leaving "Pick". Other titles pass through untouched.
            if (str.StartsWith("Starting task", StringComparison.InvariantCultureIgnoreCase) && str.EndsWith("'"))
            {
                str = str.Replace("Starting task", "").Trim(new char[] { ' ', '\'' });
            }
        
            return str;
        }

        #endregion

        #region private fields

        /// <summary>
        /// Shared by the summary and task-group headings. The two chunk fonts are for plain item
        /// lines (11 pt) and tagged item lines (9 pt).
        /// </summary>
        private static Font _fontParagraphTitle = new Font(Font.HELVETICA, 14, Font.NORMAL, BaseColor.Orange);
        private static Font _fontChunk1 = new Font(Font.HELVETICA, 11, Font.NORMAL, BaseColor.Black);
        private static Font _fontChunk2 = new Font(Font.HELVETICA, 9, Font.NORMAL, BaseColor.Black);

        #endregion
    }
}
