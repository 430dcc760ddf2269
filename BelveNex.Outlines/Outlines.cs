using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Collections;
using System.Collections.Generic;
using Microsoft.VisualStudio.Text;
using Microsoft.VisualStudio.Text.Outlining;
using Microsoft.VisualStudio.Shell.Interop;
using Microsoft.VisualStudio.ComponentModelHost;
using Microsoft.VisualStudio.OLE.Interop;
using Microsoft.VisualStudio.Text.Editor;
using IOleServiceProvider = Microsoft.VisualStudio.OLE.Interop.IServiceProvider;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.TextManager.Interop;

namespace BelveNex.Outlines
{
    /// <summary>
    /// This class can be used to fetch all the outlining regions from the current document that is opened in the  IDE.
    /// </summary>

    public class Outline
    {
        /// <summary>
        /// One-based line of the region start, as filled in by Outlines.
        /// </summary>
        private int _StartLine;
        /// <summary>
        /// Zero-based column within the start line.
        /// </summary>
        private int _StartLineOffset;
        private int _EndLine;
        /// <summary>
        /// Column one past the region's last character on its end line.
        /// </summary>
        private int _EndLineOffset;


        private bool _IsExpanded;
        private bool _IsEditorControlled;
        private string _SpanText;
        private string _BannerText;
        private int _startRow;
        private int _endRow;

        public Outline()
        {

        }
        /// <summary>
        /// BannerText, StartRow and EndRow are left at their defaults (null, 0, 0).
        /// </summary>
        public Outline(
                int StartLine,
                int StartLineOffset,
                int EndLine,
                int EndLineOffset,
                bool IsExpanded,
                bool IsEditorControlled,
                string SpanText)
        {
            this._StartLine = StartLine;
            this._StartLineOffset = StartLineOffset;
            this._EndLine = EndLine;
            this._EndLineOffset = EndLineOffset;
            this._IsExpanded = IsExpanded;
            this._IsEditorControlled = IsEditorControlled;
            this._SpanText = SpanText;
        }

        public int StartLine
        {
            get { return _StartLine; }
            set { _StartLine = value; }
        }
        public int StartLineOffset
        {
            get { return _StartLineOffset; }
            set { _StartLineOffset = value; }
        }
        public int EndLine
        {
            get { return _EndLine; }
            set { _EndLine = value; }
        }
        public int EndLineOffset
        {
            get { return _EndLineOffset; }
            set { _EndLineOffset = value; }
        }
        public bool IsExpanded
        {
            get { return _IsExpanded; }
            set { _IsExpanded = value; }
        }
        public bool IsEditorControlled
        {
            get { return _IsEditorControlled; }
            set { _IsEditorControlled = value; }
        }

        public string BannerText
        {
            get { return _BannerText; }
            set { _BannerText = value; }
        }
        public string SpanText
        {
            get { return _SpanText; }
            set { _SpanText = value; }
        }

        public int BannerTextLength
        {
            // Throws if BannerText was never assigned. The parameterised constructor does not set
            // it.
            get { return this._BannerText.Length; }
        }

        public int SpanTextLength
        {
            // Throws if SpanText is null, for example after the parameterless constructor.
            get { return this._SpanText.Length; }
        }

        /// <summary>
        /// Stored only as IsExpanded. Setting either property flips the other.
        /// </summary>
        public bool IsCollapsed
        {
            get
            {
                return !IsExpanded;
            }
            set
            {
                this.IsExpanded = !value;
            }
        }


        public int StartRow
        {
            get { return _startRow; }
            set { _startRow = value; }
        }

        public int EndRow
        {
            get { return _endRow; }
            set { _endRow = value; }
        }
    }


    /// <summary>
    /// Reads outlining regions of an open document through the editor's outlining manager. Each
    /// region becomes an Outline keyed by its one-based start line.
    /// </summary>
    public class Outlines
    {

        public Outlines()
        {

        }

        EnvDTE80.DTE2 dte;

        #region COM API helpers

        /// <summary>
        /// Helper for getting the OutliningManagerService component that
        /// can be used to obtain the OutliningManager instance instantiated on the Editor.
        /// </summary>
        IOutliningManagerService OutliningManagerService
        {
            get
            {
                return GetComponentModelService<IOutliningManagerService>();
            }
        }

        /// <summary>
        /// Obtain the VsEditorAdaptersFactoryService
        /// </summary>
        Microsoft.VisualStudio.Editor.IVsEditorAdaptersFactoryService VsEditorAdaptersFactoryService
        {
            get
            {
                return GetComponentModelService<Microsoft.VisualStudio.Editor.IVsEditorAdaptersFactoryService>();
            }
        }

        /// <summary>
        /// Fetches a COM service registered via the COM Service registration mechanism.
        /// These are the services that are registered via Package's ProvideService attribute.
        /// </summary>
        /// <typeparam name="InterfaceType">Interface implemented by the service</typeparam>
        /// <typeparam name="ServiceType">Type of the service we are looking for</typeparam>
        /// <returns>Requested Service or null</returns>
        private InterfaceType GetService<InterfaceType, ServiceType>() where InterfaceType : class
        {
            // Service queries through the DTE provider must run on the UI thread. This throws
            // otherwise.
            Microsoft.VisualStudio.Shell.ThreadHelper.ThrowIfNotOnUIThread("GetService");
            InterfaceType objectToReturn = null;

            var vsPackageServiceProvider = dte as IOleServiceProvider;
            if (vsPackageServiceProvider != null)
            {
                // Query for the service desired
                Guid guidService = typeof(ServiceType).GUID;
                Guid ridService = VSConstants.IID_IUnknown;
                IntPtr servicePtr = IntPtr.Zero;
                if (ErrorHandler.Succeeded(vsPackageServiceProvider.QueryService(ref guidService, ref ridService, out servicePtr)))
                {
                    try
                    {
                        // Convert to requested type
                        objectToReturn = Marshal.GetObjectForIUnknown(servicePtr) as InterfaceType;
                    }
                    finally
                    {
                        // QueryService hands back an AddRef'd pointer. The runtime callable
                        // wrapper takes its own reference, so this Release balances the one from
                        // QueryService, even when the cast fails.
                        Marshal.Release(servicePtr);
                    }
                }
            }

            return objectToReturn;
        }

        /// <summary>
        /// Fetches a COM service registered via the MEF exports.
        /// </summary>
        private InterfaceType GetComponentModelService<InterfaceType>() where InterfaceType : class
        {
            // MEF components are retrieved via MEF
            if (ComponentModel == null)
            {
                // Without a component model, every MEF service property yields null, and callers
                // treat that as "not open".
                return null;
            }
            return ComponentModel.GetService<InterfaceType>();
        }

        /// <summary>
        /// Returns the IComponentModel instance instantiated for this purpose.
        /// </summary>
        IComponentModel ComponentModel
        {
            get
            {
                // Returns null when the DTE field is unset or the service is unavailable. The
                // MEF-based properties then return null as well.
                return GetService<IComponentModel, SComponentModel>();
            }
        }

        /// <summary>
        /// Get the running document table.
        /// </summary>
        private IVsRunningDocumentTable RunningDocumentTable
        {
            get
            {
                return GetService<IVsRunningDocumentTable, SVsRunningDocumentTable>();
            }
        }

        /// <summary>
        /// Helper for fetching the IVsTextBuffer for a give file path
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns>IVsTextBuffer instance</returns>
        private IVsTextBuffer GetTextBuffer(string filePath)
        {
            Microsoft.VisualStudio.Shell.ThreadHelper.ThrowIfNotOnUIThread("GetTextBuffer");
            IVsTextBuffer buffer = null;
            if (RunningDocumentTable != null)
            {
                // RDT_NoLock looks the document up without taking an edit lock, so no unlock call
                // is needed afterwards. A file that is not open is reported with a success code
                // and no document data, and yields null.
                if (ErrorHandler.Succeeded(RunningDocumentTable.FindAndLockDocument(
                    (uint)_VSRDTFLAGS.RDT_NoLock,
                    filePath,
                    out IVsHierarchy _,
                    out uint _,
                    out IntPtr docData,
                    out uint _)) && docData != IntPtr.Zero)
                {
                    try
                    {
                        buffer = Marshal.GetObjectForIUnknown(docData) as IVsTextBuffer;
                    }
                    finally
                    {
                        // The document data pointer is AddRef'd by the table even with RDT_NoLock,
                        // so it is released here after wrapping.
                        Marshal.Release(docData);
                    }
                }
            }
            return buffer;
        }

        /// <summary>
        /// Gets the IVsTextManager service
        /// </summary>
        IVsTextManager TextManager
        {
            get
            {
                return GetService<IVsTextManager, SVsTextManager>();
            }
        }

        /// <summary>
        /// Helper for fetching the ITextView instance from a given file path
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns>null if no document with the given file path is open, else the associated ITextView</returns>
        private ITextView GetTextView(string filePath)
        {
            IVsTextBuffer textBuffer = GetTextBuffer(filePath);
            if (textBuffer != null && TextManager != null)
            {
                // Passing 0 for fMustHaveFocus accepts the last active view of the buffer even
                // when another window has focus.
                if (ErrorHandler.Succeeded(TextManager.GetActiveView(0, textBuffer, out IVsTextView vsTextView)))
                {
                    if (vsTextView != null && VsEditorAdaptersFactoryService != null)
                    {
                        // Converts the legacy IVsTextView into the editor's ITextView. The adapter
                        // service is needed for that.
                        return VsEditorAdaptersFactoryService.GetWpfTextView(vsTextView);
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Returns all the collapsed regions in the given file.  If the file is not open then it returns null.
        /// </summary>
        /// <param name="filePath">Path of the file to open </param>
        private IEnumerable<ICollapsed> GetCollapsedRegions(string filePath)
        {
            ITextView textView = GetTextView(filePath);
            if (textView != null && OutliningManagerService != null)
            {



                IOutliningManager outliningManager = OutliningManagerService.GetOutliningManager(textView);

                if (outliningManager != null)
                {
                   ITextSnapshot textSnapshot = textView.TextBuffer.CurrentSnapshot;

                   // The span covers the whole current snapshot, from 0 to Length, so regions
                   // anywhere in the file are returned.
                   SnapshotSpan span = new SnapshotSpan(textSnapshot, 0, textSnapshot.Length);



                    return outliningManager.GetCollapsedRegions(span);
                }
            }
            return null;
        }

        private IEnumerable<ICollapsible> GetAllRegions(string filePath)
        {
            ITextView textView = GetTextView(filePath);
            if (textView != null && OutliningManagerService != null)
            {
                IOutliningManager outliningManager = OutliningManagerService.GetOutliningManager(textView);

                if (outliningManager != null)
                {
                    ITextSnapshot textSnapshot = textView.TextBuffer.CurrentSnapshot;

                    SnapshotSpan span = new SnapshotSpan(textSnapshot, 0, textSnapshot.Length);



                    return outliningManager.GetAllRegions(span);
                }
            }
            return null;
        }
        #endregion

        #region Public API

        /// <summary>
        /// Get all the ouliing regions in the current document.
        /// </summary>
        /// <param name="Filename">Does not have to be the current document</param>
        /// <param name="dte">Visual Studio DTE object</param>
        public virtual SortedList GetOutlinedRegions(string Filename, EnvDTE80.DTE2 dte)
        {
            Microsoft.VisualStudio.Shell.ThreadHelper.ThrowIfNotOnUIThread("GetOutlinedRegions");
            // Sorted list with the Key as the Line Number to find the regions quickly
            SortedList sl = new SortedList();

            if (dte != null)
            {
                // An active document is required, but the regions are read from Filename,
                // which need not be that active document.
                if (dte.ActiveDocument != null && dte.ActiveDocument.FullName != null)
                {
                    Outline o;
                    // GetService reads this field to reach the service provider, so it has to
                    // be set before GetTextView runs. Otherwise every lookup yields null.
                    this.dte = dte;
                  
                   
                    ITextView textView = GetTextView(Filename);

                    if (textView != null)
                    {


                        ITextSnapshot textSnapshot = textView.TextBuffer.CurrentSnapshot;
                        


                        foreach (ICollapsible outline in GetAllRegions(Filename) ?? new ICollapsible[0])
                        {
                            // Extent is a tracking span. It is mapped onto this one snapshot
                            // so that positions and line lookups all refer to the same text
                            // version.
                            SnapshotSpan extent = outline.Extent.GetSpan(textSnapshot);

                            SnapshotPoint startPoint = extent.Start;
                            int startPosition       = startPoint.Position;
                            ITextSnapshotLine line  = textSnapshot.GetLineFromPosition(startPosition);
                            int start                 = line.LineNumber;
                            // The column is the absolute buffer position minus the position
                            // where its line starts. If the line starts at 120 and the region
                            // at 124, the offset is 4.
                            int startLineOffset     = startPosition - (int)line.Start;

                            SnapshotPoint endPoint = extent.End;
                            // Span End is exclusive, so the end column is one past the last
                            // character in the region.
                            int end                 = endPoint.Position;
                            ITextSnapshotLine endLine = textSnapshot.GetLineFromPosition(end);
                            int lineEnd             = endLine.LineNumber;
                            int endLineOffset       = end - (int)endLine.Start;

                            o = new Outline()
                            {
                                StartLine = start + 1,
                                EndLine = lineEnd + 1,
                                StartLineOffset = startLineOffset,
                                EndLineOffset = endLineOffset,
                                BannerText = outline.CollapsedForm.ToString(),
                                SpanText = outline.CollapsedHintForm.ToString(),
                                IsExpanded = !outline.IsCollapsed,
                            };
                            // SortedList keys must be unique: of the regions starting on the
                            // same line, such as a nested region opening on its parent's first
                            // line, the first is kept.
                            if (!sl.ContainsKey(o.StartLine)) sl.Add(o.StartLine, o);
                        }
 
                    }
                }
            }
            return sl;
        }

        /// <summary>
        /// Like GetOutlinedRegions, but only collapsed regions. Every entry has IsExpanded set to
        /// false.
        /// </summary>
        public virtual SortedList GetCollapsedRegions(string Filename, EnvDTE80.DTE2 dte)
        {
            Microsoft.VisualStudio.Shell.ThreadHelper.ThrowIfNotOnUIThread("GetCollapsedRegions");
            // Sorted list with the Key as the Line Number to find the regions quickly
            SortedList sl = new SortedList();

            if (dte != null && dte.ActiveDocument!=null && dte.ActiveDocument.FullName != null)
            {
                Outline o;
                this.dte = dte;
                
                ITextView textView = GetTextView(Filename);
                if (textView != null)
                {
                    ITextSnapshot textSnapshot = textView.TextBuffer.CurrentSnapshot;
                    // This overload returns null when no view or outlining manager is found, which
                    // gives no regions.
                    foreach (ICollapsed outline in GetCollapsedRegions(Filename) ?? new ICollapsed[0])
                    {
                        SnapshotSpan extent = outline.Extent.GetSpan(textSnapshot);

                        SnapshotPoint startPoint = extent.Start;
                        int startPosition = startPoint.Position;
                        ITextSnapshotLine line = textSnapshot.GetLineFromPosition(startPosition);
                        int start = line.LineNumber;
                        int startLineOffset = startPosition - (int)line.Start;

                        SnapshotPoint endPoint = extent.End;
                        int end = endPoint.Position;
                        ITextSnapshotLine endLine = textSnapshot.GetLineFromPosition(end);
                        int lineEnd = endLine.LineNumber;
                        int endLineOffset = end - (int)endLine.Start;

                        o = new Outline()
                        {
                            StartLine = start + 1,
                            EndLine = lineEnd + 1,
                            StartLineOffset = startLineOffset,
                            EndLineOffset = endLineOffset,
                            BannerText = outline.CollapsedForm.ToString(),
                            SpanText = outline.CollapsedHintForm.ToString(),
                            StartRow = -1, EndRow = -1,
                            IsExpanded = false
                        };
                        // The same unique-key rule applies here: the first region of a line is kept.
                        if (!sl.ContainsKey(o.StartLine)) sl.Add(o.StartLine, o);
                    }
                }
            }
            return sl;
        }
    #endregion
    }
}
