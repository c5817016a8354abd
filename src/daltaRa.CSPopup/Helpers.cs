/*
 * Static UI helpers for the popup module, covering four areas. Geometry helpers scale corner radii
 * to fit a rectangle (CheckCorners) and build a rounded outline from them (GetRoundedRectPath);
 * AdjustRect applies padding and GrayTheColor computes a gray shade. Dialog helpers show FrmDialog
 * modally and read the answer back from the static Msg.dialogReply and Msg.dialogMessage fields,
 * which each call resets first. ShowPopup_ThreadSafe moves a popup onto the UI thread of
 * AppGlobals.BaseForm, and ShowShutdownDialog uses it before recording an aborted workflow and
 * ending the process.
 */
using System;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Media;
using System.Threading;
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Common;
using daltaRa.Common.CommandLogs;
using Microsoft.VisualBasic;
using daltaRa.Database;
using daltaRa.Database.WorkflowReports;
using daltaRa.Data;

namespace daltaRa.CSPopup
{
    public static class Helpers
    {
        #region Dispose Methods

        /// <summary>
        /// Only sets the caller's reference to null; no Dispose call is made, and a null reference
        /// is left as it is. The four methods below have identical bodies.
        /// </summary>
        public static void SafeDispose(ref object obj)
        {
            if (!(obj == null))
            {
                obj = null;
            }
        }

        public static void SafeDisposeArray(ref object obj)
        {
            if (!(obj == null))
            {
                obj = null;
            }
        }


        public static void SafeDispose2DArray(ref object obj)
        {
            if (!(obj == null))
            {
                obj = null;
            }
        }

        public static void SafeDisposeList(ref object obj)
        {
            if (!(obj == null))
            {
                obj = null;
            }
        }

        public static void SafeDispose2DList(ref object obj)
        {
            if (!(obj == null))
            {
                obj = null;
            }
        }
        #endregion

        #region GraphicsPath

        /// <summary>
        /// Corner radii are first fitted to BaseRect by CheckCorners, but the edges are drawn on
        /// the rounded integer copies of its bounds. Each side is a straight line from the end of
        /// one corner to the start of the next, followed by a quarter arc whose bounding square is
        /// twice the radius. Example: x=0, width=100, upper-right radius 10 gives a top line ending
        /// at 90 and an arc in the box (80,0,20,20) sweeping from 270° to 0°.
        /// </summary>
        public static GraphicsPath GetRoundedRectPath(RectangleF BaseRect, CornersProperty corners, bool Check_Corners = true)
        {
            GraphicsPath Path = new GraphicsPath();
            int x = (int)Math.Round(BaseRect.X);
            int y = (int)Math.Round(BaseRect.Y);
            int width = (int)Math.Round(BaseRect.Width);
            int height = (int)Math.Round(BaseRect.Height);
            {
                var withBlock = CheckCorners(corners, BaseRect, Check_Corners);
                int UpperX = withBlock.UpperLeft;
                int UpplerY = withBlock.UpperRight;
                // UpperX and UpplerY are reused for every edge: the first holds the starting
                // corner's radius, the second the ending corner's radius, which is then doubled
                // into the arc's diameter.
                Path.AddLine(x + UpperX, y, x + width - UpplerY, y);
                // A zero radius skips the arc, so that corner stays square and the next line
                // starts where this one ended.
                if (UpplerY > 0)
                {
                    UpplerY *= 2;
                    Path.AddArc(x + width - UpplerY, y, UpplerY, UpplerY, 270, 90);
                }
                UpperX = withBlock.UpperRight;
                UpplerY = withBlock.LowerRight;
                Path.AddLine(x + width, y + UpperX, x + width, y + height - UpplerY);
                if (UpplerY > 0)
                {
                    UpplerY *= 2;
                    Path.AddArc(x + width - UpplerY, y + height - UpplerY, UpplerY, UpplerY, 0, 90);
                }
                UpperX = withBlock.LowerRight;
                UpplerY = withBlock.LowerLeft;
                Path.AddLine(x + width - UpperX, y + height, x + UpplerY, y + height);
                if (UpplerY > 0)
                {
                    UpplerY *= 2;
                    Path.AddArc(x, y + height - UpplerY, UpplerY, UpplerY, 90, 90);
                }
                UpperX = withBlock.LowerLeft;
                UpplerY = withBlock.UpperLeft;
                Path.AddLine(x, y + height - UpperX, x, y + UpplerY);
                if (UpplerY > 0)
                {
                    UpplerY *= 2;
                    Path.AddArc(x, y, UpplerY, UpplerY, 180, 90);
                }
            }
            return Path;
        }

        #endregion

        #region Corners
        /// <summary>
        /// Shrinks pairs of radii that would overlap along an edge, checking top, right, bottom and
        /// left in that order. An edge whose two radii together exceed its length is scaled by
        /// length over sum. Example: width 40 with upper radii 30 and 30 gives 40/60 ≈ 0.667, so
        /// both become 20. A later check can shrink a radius again that an earlier one already
        /// scaled. When both radii of an edge are zero, the ratio is infinite or NaN, fails the
        /// &lt; 1 test, and nothing changes.
        /// </summary>
        public static CornersProperty CheckCorners(CornersProperty c, RectangleF butRect, bool check_Corners = true)
        {
            // With checking turned off, the radii are returned unchanged even if they exceed the
            // rectangle.
            if (!check_Corners)
                return c;

            float zoomRatio = butRect.Width / (c.UpperLeft + c.UpperRight);
            if (zoomRatio < 1f)
            {
                c.UpperLeft = (short)Math.Round(c.UpperLeft * zoomRatio);
                c.UpperRight = (short)Math.Round(c.UpperRight * zoomRatio);
            }
            // The right edge is compared against the height, using the upper-right and lower-right
            // radii.
            zoomRatio = butRect.Height / (c.UpperRight + c.LowerRight);
            if (zoomRatio < 1f)
            {
                c.UpperRight = (short)Math.Round(c.UpperRight * zoomRatio);
                c.LowerRight = (short)Math.Round(c.LowerRight * zoomRatio);
            }
            zoomRatio = butRect.Width / (short)(c.LowerRight + c.LowerLeft);
            if (zoomRatio < 1f)
            {
                c.LowerRight = (short)Math.Round(c.LowerRight * zoomRatio);
                c.LowerLeft = (short)Math.Round(c.LowerLeft * zoomRatio);
            }
            zoomRatio = butRect.Height / (c.UpperLeft + c.LowerLeft);
            if (zoomRatio < 1f)
            {
                c.UpperLeft = (short)Math.Round(c.UpperLeft * zoomRatio);
                c.LowerLeft = (short)Math.Round(c.LowerLeft * zoomRatio);
            }
            return c;
        }
        #endregion

        #region Padding

        /// <summary>
        /// Horizontal is Left+Right and Vertical is Top+Bottom, so the rectangle shrinks by both
        /// sides and then moves by the left and top amounts. Example: (0,0,100,50) with padding
        /// 5,2,5,2 becomes (5,2,90,46). Padding larger than the size gives a negative width or
        /// height.
        /// </summary>
        public static RectangleF AdjustRect(RectangleF BaseRect, Padding Pad)
        {
            BaseRect.Width -= Pad.Horizontal;
            BaseRect.Height -= Pad.Vertical;
            BaseRect.Offset(Pad.Left, Pad.Top);
            return BaseRect;
        }


        #endregion

        #region GrayScale
        public static Color GrayTheColor(Color GrayColor)
        {
            // The weights add up to 1, so the result stays within 0–255. Example: R10 G20 B30
            // gives 3 + 11.8 + 3.3 = 18.1, which rounds to 18. Alpha is carried over unchanged.
            int GrayAverage = (int)Math.Round((GrayColor.R * 0.3) + (GrayColor.G * 0.59) + (GrayColor.B * 0.11));
            return Color.FromArgb(GrayColor.A, GrayAverage, GrayAverage, GrayAverage);
        }


        #endregion

        #region Show MessageDetails

        /// <summary>
        /// Blocks until the dialog closes and returns the DialogResult name when one was set,
        /// otherwise the text in Msg.dialogMessage. The form is disposed by the using block once
        /// ShowDialog returns.
        /// </summary>
        public static string ShowMessage(string msg, string buttons, bool isTopMost = false, Form parent = null, string auxMsg = "", int displayTime = -1, int beepTimer = -1, bool hideWaitDisplay = true, bool manageLockScreen = true, double offsetYPercentage = 0, DataTable dataTable = null, string footerMsg = "")
        {
            // The shared reply fields are cleared first, so a value left by an earlier dialog is
            // not returned if this one sets neither field.
            Msg.dialogReply = DialogResult.None;
            Msg.dialogMessage = "";
            using (var frm = new FrmDialog(msg, buttons, parent, auxMsg, displayTime, beepTimer, hideWaitDisplay, manageLockScreen, offsetYPercentage, dataTable, footerMsg) { TopMost = isTopMost })
                frm.ShowDialog();

            var auditParameters = new object[]
            {
                msg,
                Msg.dialogReply.ToString()
            };

            // The message and the reply are written to the audit trail after the dialog closes and
            // before the result is returned.
            new AuditTrailsService().ReportAction("Answer Message", "", EnumAuditEventLabel.MessageDecision_Yes_Clicked.ToString(), auditParameters);

            if (Msg.dialogReply != DialogResult.None)
            {
                return Msg.dialogReply.ToString();
            }
            else
            {
                return Msg.dialogMessage;
            }

        }


        /// <summary>
        /// Does the same as ShowMessage with fewer options. The offset constructor is used only for
        /// a positive offset; zero or a negative value uses the plain constructor.
        /// </summary>
        public static string ShowPopup(string msg, string buttons = "OK", bool isTopMost = false, double offsetYPercentage = 0)
        {
            FrmDialog frm = null;
            Msg.dialogReply = DialogResult.None;
            Msg.dialogMessage = "";

            if (offsetYPercentage > 0)
            {
                frm = new FrmDialog(msg, buttons, offsetYPercentage);
            }
            else
            {
                frm = new FrmDialog(msg, buttons);
            }

            frm.TopMost = isTopMost;
            frm.ShowDialog();

            var auditParameters = new object[]
            {
                msg,
                Msg.dialogReply.ToString()
            };

            new AuditTrailsService().ReportAction("Answer Message", "", EnumAuditEventLabel.MessagePopup_Opened.ToString(), auditParameters);

            if (Msg.dialogReply != DialogResult.None)
            {
                return Msg.dialogReply.ToString();
            }
            else
            {
                return Msg.dialogMessage;
            }
        }

        /// <summary>
        /// Both services are created once, when the class is first used, and are shared by every
        /// call to ShowShutdownDialog.
        /// </summary>
        private static readonly CommandLogsService _commandLogsService = new CommandLogsService();
        private static readonly IWorkflowReportsService _workflowReportsService = new WorkflowReportsService();
        /// <summary>
        /// Order matters here. The fault popup blocks until acknowledged, then the abort is
        /// recorded and saved, the run's failure reason is updated and the command log is written.
        /// Environment.Exit(0) comes last because nothing after it runs.
        /// </summary>
        public static void ShowShutdownDialog()
        {
            ShowPopup_ThreadSafe("Bumper Fault" + Environment.NewLine + Environment.NewLine + "       The system stopped due to an unexpected bumper fault" + Environment.NewLine + Environment.NewLine + "To clear the fault:" + Environment.NewLine + Environment.NewLine + "1) Turn off the daltaRa and manually move the axis so that the bumper is clear of any obstacles." + Environment.NewLine + "If a tool is engaged move the foot downwards and rotate away from the syringe needle."
                + Environment.NewLine + Environment.NewLine + "2) Switch the daltaRa back on." + Environment.NewLine + Environment.NewLine + "3) Press OK to close the software, then manually restart the software and release the tool if engaged.", "Ok",true);

            // The chained assignments write "Aborted", the empty action fields and the fault text
            // into both the shared WF_RUN_TIME data and this event. The timestamp is UTC ticks.
            var c = new DbWorkflowReportEvent
            {
                TimeStamp = DateTime.Now.ToUniversalTime().Ticks,
                WorkflowRunId = WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID,
                WorkflowStatus = WF_RUN_TIME.WorkflowRunTimeData.WorkflowStatus = "Aborted",
                WorkflowProcess = WF_RUN_TIME.WorkflowRunTimeData.WorkflowProcess,
                TaskGroupIndex = WF_RUN_TIME.WorkflowRunTimeData.TaskGroupIndex,
                TaskIndex = WF_RUN_TIME.WorkflowRunTimeData.TaskIndexInTaskGroup,
                TaskName = WF_RUN_TIME.WorkflowRunTimeData.TaskName,
                TaskProcedure = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure,
                TaskProcedureAction = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedureAction = "",
                TaskProcedureActionElement = WF_RUN_TIME.WorkflowRunTimeData.TaskProcedureActionElement = "",
                WorkflowReportEventDetails = WF_RUN_TIME.WorkflowRunTimeData.WorkflowReportEventDetails = "Bumper Fault Detected. Workflow Stopped."
            };
            _workflowReportsService.AddWFReportEvent(c);
            _workflowReportsService.SaveWFReportEvents();

            WFData.UofW.WfRun.UpdateWFRunFailureReason(WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID, true);
            _commandLogsService.WriteToCommandLogsCSVFile(false);

            Environment.Exit(0);
        }

        /// <summary>
        /// Called from a worker thread, this queues ShowPopup onto the base form's UI thread and
        /// blocks the caller until the dialog closes. That thread must therefore be free to process
        /// messages. With no base form, or when already on the UI thread, it shows the popup
        /// directly.
        /// </summary>
        public static string ShowPopup_ThreadSafe(string msg, string buttons, bool isTopMost = false, double offsetYPercentage = 0)
        {
            var form = AppGlobals.BaseForm;

            if (form != null && form.InvokeRequired)
            {
                var msgBoxResult = "";

                var waitHandle = new ManualResetEvent(false);

                form.BeginInvoke((MethodInvoker)delegate()
                {
                    // The finally block releases the waiting thread even if ShowPopup throws. In
                    // that case the exception surfaces on the UI thread and this method returns an
                    // empty string.
                    try
                    {
                        msgBoxResult = ShowPopup(msg, buttons, isTopMost, offsetYPercentage);
                    }
                    finally
                    {
                        waitHandle.Set();
                    }
                });
                waitHandle.WaitOne();

                return msgBoxResult;
            }
            else
            {
                return ShowPopup(msg, buttons, isTopMost, offsetYPercentage);
            }
        }

        #endregion

        #region Tracker Class
        /// <summary>
        /// Holds a rectangle through a plain get/set property and provides a conversion from
        /// ContentAlignment to StringFormat for drawing text.
        /// </summary>
        public class DesignerRectTracker
        {
            private RectangleF _TrackerRectangle;

            public RectangleF TrackerRectangle
            {
                get
                {
                    return _TrackerRectangle;
                }
                set
                {
                    _TrackerRectangle = value;
                }
            }

            /// <summary>
            /// The vertical part of the alignment maps to LineAlignment and the horizontal part to
            /// Alignment: top or left become Near, middle or center become Center, and bottom or
            /// right become Far. A new StringFormat is created on each call and handed to the
            /// caller.
            /// </summary>
            public static StringFormat GetStringFormat(ContentAlignment ctrlalign)
            {
                StringFormat Strfrmt = new StringFormat();
                switch (ctrlalign)
                {
                    case ContentAlignment.MiddleCenter:
                        {
                            Strfrmt.LineAlignment = StringAlignment.Center;
                            Strfrmt.Alignment = StringAlignment.Center;
                            break;
                        }

                    case ContentAlignment.MiddleLeft:
                        {
                            Strfrmt.LineAlignment = StringAlignment.Center;
                            Strfrmt.Alignment = StringAlignment.Near;
                            break;
                        }

                    case ContentAlignment.MiddleRight:
                        {
                            Strfrmt.LineAlignment = StringAlignment.Center;
                            Strfrmt.Alignment = StringAlignment.Far;
                            break;
                        }

                    case ContentAlignment.TopCenter:
                        {
                            Strfrmt.LineAlignment = StringAlignment.Near;
                            Strfrmt.Alignment = StringAlignment.Center;
                            break;
                        }

                    case ContentAlignment.TopLeft:
                        {
                            Strfrmt.LineAlignment = StringAlignment.Near;
                            Strfrmt.Alignment = StringAlignment.Near;
                            break;
                        }

                    case ContentAlignment.TopRight:
                        {
                            Strfrmt.LineAlignment = StringAlignment.Near;
                            Strfrmt.Alignment = StringAlignment.Far;
                            break;
                        }

                    case ContentAlignment.BottomCenter:
                        {
                            Strfrmt.LineAlignment = StringAlignment.Far;
                            Strfrmt.Alignment = StringAlignment.Center;
                            break;
                        }

                    case ContentAlignment.BottomLeft:
                        {
                            Strfrmt.LineAlignment = StringAlignment.Far;
                            Strfrmt.Alignment = StringAlignment.Near;
                            break;
                        }

                    case ContentAlignment.BottomRight:
                        {
                            Strfrmt.LineAlignment = StringAlignment.Far;
                            Strfrmt.Alignment = StringAlignment.Far;
                            break;
                        }
                    // Values outside the nine named alignments keep the StringFormat defaults.
                    default:
                        {
                            break;
                        }

                }
                return Strfrmt;
            }
        }
            #endregion
        }
    }
