/*
 * Walks a Visual Studio solution's item hierarchy depth-first and reports each item to the handler
 * of the Changed event, which builds the tree node and hands it back so the item's children can
 * hang beneath it. LoadSolution gets the solution hierarchy from the DTE's service provider and
 * starts at its root. A nested hierarchy, such as a project, is entered at its own root and
 * continues under the same parent node. For each node left without an image, a file path comes
 * from a shared SortedList keyed by extension and open/closed state; when icons are harvested, a
 * missing one is taken from the hierarchy's image list, its icon handle or the shell, saved under
 * the image folder and added to that list. Errors are caught per item and written to an optional
 * trace log.
 */
using EnvDTE80;
using Microsoft.VisualStudio.OLE.Interop;
using Microsoft.VisualStudio.Shell.Interop;
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.IO;
using EnvDTE;
using BelveNex.Controls;

namespace BelveNex.SolutionEnumerator
{
    /// <summary>
    /// Holds the DTE, the shared image cache and the trace settings. LoadSolution is the entry
    /// point, and Changed needs a handler before it is called.
    /// </summary>
    public class EnumerateSolution
    {
        private const int MAX_PATH = 260;
        /// <summary>
        /// Compared with an int property value; -1 as an int has the same bits as VSITEMID_NIL.
        /// </summary>
        private const int IMAGE_NONE = -1;
        /// <summary>
        /// All bits set (0xFFFFFFFF): the item id a hierarchy uses for no item, which ends a child
        /// or sibling chain.
        /// </summary>
        private const uint VSITEMID_NIL = uint.MaxValue;
        /// <summary>
        /// 0xFFFFFFFE: the id of a hierarchy's own root item. Every walk starts here, and a nested
        /// hierarchy is entered only when it reports this id.
        /// </summary>
        private const uint VSITEMID_ROOT = unchecked((uint)(-2));

        private readonly EnvDTE80.DTE2 _DTE;
        /// <summary>
        /// Number of spaces put before each trace line. LoadSolution sets it to 1, it rises by 2
        /// when a node is added, and the caller lowers it by 2 after each child returns.
        /// </summary>
        private int _traceIndent = 0;
        private StreamWriter _TraceStreamWriter;
        /// <summary>
        /// Cache shared with the caller: keys such as "cs_Closed" map to saved image file paths.
        /// AddImage adds to it and AddNodeToTreeView reads it.
        /// </summary>
        private SortedList _imageList;
        /// <summary>
        /// Folder in which new image files are written as Key + ".gif".
        /// </summary>
        private readonly string _imageListPath;

        private readonly bool _trace;
        /// <summary>
        /// Relative name used until LoadSolution replaces it with a temp file path when tracing is
        /// on.
        /// </summary>
        private string _logFilename = "BelveNex.SolutionEnumerator";

        /// <summary>
        /// Raised once per added item. The handler creates a node under ParentNode (null at the top
        /// level) and returns it through Node; returning null adds nothing, and the item's children
        /// are then placed under ParentNode. Item is the item's automation object and ItemID the
        /// boxed uint item id.
        /// </summary>
        public delegate void NodeAdded(
            IVsHierarchy hierarchy,
            TreeNode ParentNode,
            out TreeNode Node,
            object Item,
            object ItemID,
            string Name);

        public event NodeAdded Changed;

        /// <summary>
        /// Only stores its arguments; ImageList is used by reference, so images found during a walk
        /// stay visible to the caller afterwards.
        /// </summary>
        public EnumerateSolution(DTE2 dte, SortedList ImageList, string imageListPath, bool trace)
        {
            this._DTE = dte;
            this._imageListPath = imageListPath;
            _imageList = ImageList;
            _trace = trace;
        }

        /// <summary>
        /// Returns a new temporary path ending in .log that does not exist yet. On failure the
        /// error goes to the console and an empty string is returned.
        /// </summary>
        private string CreateTmpFile(string ext)
        {
            string filename = string.Empty;
            try
            {
                // GetTempFileName creates an empty file, which is deleted: changing the extension
                // gives a different path, which StreamWriter then creates when it first appends to it.
                filename = Path.GetTempFileName();
                File.Delete(filename);
                filename = Path.ChangeExtension(filename, ".log");
            }
            catch (Exception ex)
            {
                Console.WriteLine("Unable to create TEMP file or set its attributes: " + ex.Message);
            }

            return filename;
        }

        /// <summary>
        /// Opens the file, appends one line and closes it on every call, so nothing stays buffered
        /// if a later step fails. The message is bracketed and indented by _traceIndent spaces; an
        /// indent of 3 gives "   [text]".
        /// </summary>
        private void LogTrace(string message)
        {
            if (_trace)
            {
                _TraceStreamWriter = new StreamWriter(_logFilename, true);
                _TraceStreamWriter.WriteLine(string.Format("{0}[{1}]", new string(' ', _traceIndent), message));
                _TraceStreamWriter.Close();
            }
        }

        /// <summary>
        /// With tracing on, each call starts a new log file. A failure while getting the solution
        /// service is logged, and the method then returns without raising Changed.
        /// </summary>
        public void LoadSolution(bool LoadIcons, bool visibleNodesOnly)
        {
            _traceIndent = 1;
            if (_trace)
            {
                _logFilename = CreateTmpFile("log");
            }
            try
            {
                // The DTE object also implements the OLE service provider, which is how the
                // solution service is reached.
                Microsoft.VisualStudio.OLE.Interop.IServiceProvider serviceProvider = (Microsoft.VisualStudio.OLE.Interop.IServiceProvider)this._DTE;
                // The solution service object also implements IVsHierarchy; its root item is the
                // solution itself.
                IVsHierarchy solutionHierarchy = (IVsHierarchy)GetService(serviceProvider, typeof(SVsSolution), typeof(IVsSolution));
                ProcessHierarchy(solutionHierarchy, null, LoadIcons, visibleNodesOnly);
            }
            catch (Exception ex)
            {
                LogTrace("LoadSolution failed: " + ex.ToString());
            }
        }

        /// <summary>
        /// Starts a walk at the hierarchy's root with recursion level 0 and treats it as a solution
        /// hierarchy. This is done both for the solution and for each nested hierarchy.
        /// </summary>
        private void ProcessHierarchy(
            IVsHierarchy hierarchy,
            TreeNode Parent,
            Boolean HarvestIcons,
            bool visibleNodesOnly)
        {
            ProcessHierarchyNodeRecursively(hierarchy, VSITEMID_ROOT, 0, true, Parent, HarvestIcons, visibleNodesOnly);
        }

        /// <summary>
        /// Returns the node created for itemId, the parent node when the handler created none, or
        /// null when the item was a nested hierarchy or adding failed. An exception ends this
        /// item's walk; it is logged and the node built so far is returned.
        /// </summary>
        private TreeNode ProcessHierarchyNodeRecursively(
            IVsHierarchy hierarchy, uint itemId, int recursionLevel,
            bool hierIsSolution, TreeNode ParentNode, Boolean HarvestIcons, bool visibleNodesOnly)
        {
            int hr;
            IntPtr nestedHierarchyObj = IntPtr.Zero;
            uint nestedItemId = 0;
            object pVar = null;
            uint pItemId;
            Guid iid;
            IVsHierarchy nestedHierarchy;

            TreeNode thisNode = null;
            try
            {
                // Get the type of the node.
                hr = hierarchy.GetProperty(itemId, (int)__VSHPROPID.VSHPROPID_TypeGuid, out pVar);

                // Check first if this node is a nested hierarchy.
                iid = typeof(IVsHierarchy).GUID;

                // On success the out pointer carries a COM reference, which this method releases
                // in both branches.
                hr = hierarchy.GetNestedHierarchy(itemId, ref iid, out nestedHierarchyObj, out nestedItemId);

                // A nested hierarchy is walked only when it is entered at its root, for example a
                // project under the solution. Its root takes the place of this item, so no node is
                // added for the item itself.
                if (hr == Microsoft.VisualStudio.VSConstants.S_OK && nestedHierarchyObj != System.IntPtr.Zero && nestedItemId == VSITEMID_ROOT)
                {
                    // Get the new hierarchy.
                    nestedHierarchy = Marshal.GetObjectForIUnknown(nestedHierarchyObj) as IVsHierarchy;
                    Marshal.Release(nestedHierarchyObj);    // we are responsible to release this
                    if (nestedHierarchy != null)
                    {
                        ProcessHierarchy(nestedHierarchy, ParentNode, HarvestIcons, visibleNodesOnly);
                    }
                }
                else
                {
                    // A nested hierarchy entered at another item is not used; its reference is released.
                    if (nestedHierarchyObj != System.IntPtr.Zero) Marshal.Release(nestedHierarchyObj);
                    // Balanced by the caller, which subtracts 2 after this call returns.
                    _traceIndent = _traceIndent + 2;
                    recursionLevel++;

                    // add this item to tree
                    thisNode = AddNodeToTreeView(hierarchy, itemId, ParentNode, HarvestIcons);

                    // Visible-child properties are used when the caller asks for them. They are
                    // also used for the direct children of a root walked as a solution, that is,
                    // at level 1 after the increment above.
                    bool visibleChildrenOnly = visibleNodesOnly || hierIsSolution && recursionLevel == 1;
                    hr = hierarchy.GetProperty(itemId, visibleChildrenOnly ? (int)__VSHPROPID.VSHPROPID_FirstVisibleChild : (int)__VSHPROPID.VSHPROPID_FirstChild, out pVar);

                    // Walks the sibling chain: each child is processed recursively with this
                    // item's node as its parent, and the next sibling is then read from that
                    // child's id.
                    while (hr == Microsoft.VisualStudio.VSConstants.S_OK && pVar != null)
                    {
                        if (hr != Microsoft.VisualStudio.VSConstants.S_OK)
                        {
                            break;
                        }

                        // Either form of all bits set marks the end of the chain. For example, a
                        // child id boxed as int -1 stops the walk just as uint 0xFFFFFFFF does.
                        if ((pVar is int && (int)pVar == IMAGE_NONE) || (pVar is uint && (uint)pVar == VSITEMID_NIL))
                        {
                            break;
                        }

                        pItemId = GetItemId(pVar);

                        // The children of this item hang below thisNode. The returned node is
                        // stored, but the loop keeps using thisNode as the parent.
                        ParentNode = ProcessHierarchyNodeRecursively(hierarchy, pItemId, recursionLevel, hierIsSolution, thisNode
                            , HarvestIcons, visibleNodesOnly);
                        _traceIndent = _traceIndent - 2;

                        pVar = null;

                        visibleChildrenOnly = visibleNodesOnly || hierIsSolution && recursionLevel == 1;

                        // Got to next item at this level.
                        hr = hierarchy.GetProperty(pItemId, visibleChildrenOnly ? (int)__VSHPROPID.VSHPROPID_NextVisibleSibling : (int)__VSHPROPID.VSHPROPID_NextSibling, out pVar);

                        // A success code other than S_OK, such as S_FALSE, ends the chain through
                        // the break. A failure code makes ThrowOnFailure throw; the catch below
                        // logs it and returns thisNode.
                        if (hr == Microsoft.VisualStudio.VSConstants.S_OK)
                        {
                            pItemId = GetItemId(pVar);
                        }
                        else
                        {
                            Microsoft.VisualStudio.ErrorHandler.ThrowOnFailure(hr); // any error, we stop
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogTrace("ProcessHierarchyNodeRecursively exception: " + ex.ToString());
            }
            return thisNode;
        }

        /// <summary>
        /// Turns the boxed VARIANT integer a hierarchy returns into an item id. Signed values keep
        /// their bits: int -1 becomes 0xFFFFFFFF, and short -2 becomes 0xFFFFFFFE through sign
        /// extension. A long keeps its low 32 bits, and null or any other type gives VSITEMID_NIL.
        /// </summary>
        private static uint GetItemId(object pvar)
        {
            if (pvar == null) return VSITEMID_NIL;
            if (pvar is int) return (uint)(int)pvar;
            if (pvar is uint) return (uint)pvar;
            if (pvar is short) return (uint)(short)pvar;
            if (pvar is ushort) return (ushort)pvar;
            if (pvar is long) return (uint)(long)pvar;
            return VSITEMID_NIL;
        }

        /// <summary>
        /// The name, not the number, goes into an image key: string.Format writes "Closed" or
        /// "Open", giving keys like "cs_Closed".
        /// </summary>
        enum NodeStates
        {
            Open = 1,
            Closed = 2
        }

        /// <summary>
        /// Reads the item's name, canonical name and automation object, lets the Changed handler
        /// create the node, and then fills in an image only when the node's ImageFilename is empty.
        /// With no handler the Changed call throws; the error is logged and null is returned.
        /// </summary>
        private TreeNode AddNodeToTreeView(
            IVsHierarchy hierarchy,
            uint itemId,
            TreeNode ParentNode,
            bool HarvestIcons
            )
        {
            object objName = null;
            string Name = "";
            string CannonicalName = "";
            string imageFilename = "";
            
            try
            {
                int hr = hierarchy.GetProperty(
                    itemId,
                    (int)__VSHPROPID.VSHPROPID_Name,
                    out objName);

                // The extension of this name chooses the image key, and the whole name is passed
                // to the shell icon lookup.
                hierarchy.GetCanonicalName(
                    itemId,
                    out CannonicalName);

                object objItem;
                // The automation object of the item.
                hierarchy.GetProperty(
                    itemId,
                    (int)__VSHPROPID.VSHPROPID_ExtObject,
                    out objItem);

                // Without a readable name, the handler gets an empty string.
                if (hr == Microsoft.VisualStudio.VSConstants.S_OK && objName != null)
                {
                    Name = objName.ToString();
                }

                if (CannonicalName == null)
                {
                    CannonicalName = "";
                }

                TreeNode thisNode;

                // Add to TreeView
                Changed(hierarchy, ParentNode, out thisNode, objItem, itemId, Name);

                // A node to which the handler already gave an image is returned unchanged.
                if (thisNode == null || thisNode.ImageFilename == "")
                {
                    if (thisNode == null)
                    {
                        // Children then attach to the parent, and the parent's image is left as it
                        // is.
                        thisNode = ParentNode;

                        if (ParentNode == null)
                        {
                            LogTrace("ParentNode and thisNode are null");

                        }
                    }
                    else
                    {
                        // For example, "Form1.cs" gives "cs", so the keys tried are "cs_Closed"
                        // and "cs_Open".
                        string extn = GetExtension(CannonicalName);
                        string Key = "";
                        if (HarvestIcons)
                        {

                            Key = string.Format("{0}_{1}", extn, NodeStates.Closed);

                            // A cached closed image is reused; otherwise the icon is extracted,
                            // and AddImage saves and caches it.
                            if (_imageList.ContainsKey(Key))
                            {
                                imageFilename = _imageList.GetByIndex(_imageList.IndexOfKey(Key)).ToString();
                            }
                            else
                            {
                                imageFilename = GetTreeNodeImageFilename(hierarchy, itemId, NodeStates.Closed, CannonicalName);

                            }

                            // The open-state image is fetched only so that it gets saved and
                            // cached. Its path is not kept, and the node shows the closed image.
                            Key = string.Format("{0}_{1}", extn, NodeStates.Open);

                            if (_imageList.ContainsKey(Key))
                            {
                                _imageList.GetByIndex(_imageList.IndexOfKey(Key)).ToString();
                            }
                            else
                            {
                                GetTreeNodeImageFilename(hierarchy, itemId, NodeStates.Open, CannonicalName);
                            }


                        }
                        else
                        {
                            // Without harvesting, only images already in the cache are used; an
                            // extension not in the cache leaves the node's ImageFilename empty.
                            if (imageFilename == "")
                            {
                                Key = string.Format("{0}_{1}", extn, NodeStates.Closed);

                                if (_imageList.ContainsKey(Key))
                                {
                                    imageFilename = _imageList.GetByIndex(_imageList.IndexOfKey(Key)).ToString();
                                }


                                Key = string.Format("{0}_{1}", extn, NodeStates.Open);

                                if (_imageList.ContainsKey(Key))
                                {
                                    _imageList.GetByIndex(_imageList.IndexOfKey(Key)).ToString();
                                }

                            }
                        }

                        thisNode.ImageFilename = imageFilename;

                    }

                }

                return thisNode;
            }
            catch (Exception ex)
            {
                LogTrace("AddNodeToTreeView: " + ex.ToString());

                return null;
            }
        }

        /// <summary>
        /// QueryService returns a pointer that holds a reference, while the wrapper from
        /// GetObjectForIUnknown holds its own, so the pointer is released at once. A negative
        /// result becomes an exception; any other non-zero result returns null.
        /// </summary>
        private object GetService(Microsoft.VisualStudio.OLE.Interop.IServiceProvider serviceProvider, System.Type serviceType, System.Type interfaceType)
        {
            object service = null;
            int Result = 0;
            Guid gdType = serviceType.GUID;
            Guid gdInterface = interfaceType.GUID;

            // Get Service.
            Result = serviceProvider.QueryService(ref gdType, ref gdInterface, out System.IntPtr ppvObject);
            if (Result != 0)
            {
                System.Runtime.InteropServices.Marshal.ThrowExceptionForHR(Result);
            }
            else if (ppvObject != System.IntPtr.Zero)
            {
                // Get Object
                service = System.Runtime.InteropServices.Marshal.GetObjectForIUnknown(ppvObject);
                System.Runtime.InteropServices.Marshal.Release(ppvObject);
            }
            return service;
        }

        /// <summary>
        /// Tries three sources in order and stops at the first that yields a file: the hierarchy's
        /// image list, the hierarchy's icon handle, and then the shell icon for the canonical name.
        /// Item id 0 and VSITEMID_NIL give an empty string.
        /// </summary>
        private string GetTreeNodeImageFilename(IVsHierarchy hierarchy, uint itemId, NodeStates folderState, string canonicalName)
        {
            string imageFilename = "";
            // Get the item's image handle. The value returned can represent either 
            // a GDI handle to an icon or an index into an image list 
            if (hierarchy != null && itemId > 0 && itemId != VSITEMID_NIL)
            {
                imageFilename = GetIconWithImageList(hierarchy, itemId, folderState, canonicalName);

                if (imageFilename == "")
                {
                    imageFilename = GetIconWithoutImageList(hierarchy, itemId, folderState, canonicalName);
                }

                if (imageFilename == "")
                {
                    imageFilename = GetIconFromShell(canonicalName, folderState);
                }
            }


            return imageFilename;
        }

        /// <summary>
        /// The image list belongs to the root item and serves every item of the hierarchy. Each
        /// item gives an index into it: the open-folder index for Open and the normal index for
        /// Closed.
        /// </summary>
        private string GetIconWithImageList(IVsHierarchy hierarchy, uint itemId, NodeStates NodeState, string canonicalName)
        {
            string imageFilename = "";
            // Get the image list for the current hierarchy. 
            int hr = hierarchy.GetProperty(VSITEMID_ROOT, (int)__VSHPROPID.VSHPROPID_IconImgList, out object pvar); 
            if ((hr == Microsoft.VisualStudio.VSConstants.S_OK) && (pvar != null))
            {
                // Convert.ToInt64 accepts the handle whether it was boxed as an int or a long.
                IntPtr handle = new IntPtr(Convert.ToInt64(pvar));
                // Starting from S_FALSE means that a state other than Open or Closed skips the
                // lookup.
                hr = (int)Microsoft.VisualStudio.VSConstants.S_FALSE;
                if (NodeState == NodeStates.Open)
                {
                    {
                        hr = hierarchy.GetProperty(itemId, (int)__VSHPROPID.VSHPROPID_OpenFolderIconIndex, out pvar); 
                    }
                }
                else if (NodeState == NodeStates.Closed)
                {
                    {
                        hr = hierarchy.GetProperty(itemId, (int)__VSHPROPID.VSHPROPID_IconIndex, out pvar); 
                    }
                }

                if (hr == Microsoft.VisualStudio.VSConstants.S_OK)
                {
                    int imageListindex = Convert.ToInt32(pvar);

                    // ImageList_GetIcon creates a new icon (flags 0 draws it normally), so
                    // AddImage is told to destroy it.
                    IntPtr iconHandle = ImageList_GetIcon(handle, imageListindex, 0);

                    if (iconHandle != IntPtr.Zero)
                    {
                        imageFilename = AddImage(iconHandle, ShouldDestroyIcon.Yes, canonicalName, NodeState);
                    }
                }
            }
            return imageFilename;
        }

        /// <summary>
        /// Fallback to an icon handle the hierarchy exposes directly. That handle still belongs to
        /// the hierarchy, so AddImage is told not to destroy it.
        /// </summary>
        private string GetIconWithoutImageList(IVsHierarchy hierarchy, uint itemId, NodeStates folderState, string canonicalName)
        {
            string imageFilename = "";

            // 1 is S_FALSE, so a state other than Open or Closed yields no image.
            int hr =  1;
            IntPtr iconHandle = IntPtr.Zero;
            object pvar = null;
            if (folderState == NodeStates.Open)
            {
                hr = hierarchy.GetProperty(itemId, (int)__VSHPROPID.VSHPROPID_OpenFolderIconHandle, out pvar); 
            }
            else if (folderState == NodeStates.Closed)
            {
                hr = hierarchy.GetProperty(itemId, (int)__VSHPROPID.VSHPROPID_IconHandle, out pvar); 
            }

            if ((hr == Microsoft.VisualStudio.VSConstants.S_OK) && (pvar != null))
            {
                iconHandle = new IntPtr(Convert.ToInt64(pvar));

                if (iconHandle != IntPtr.Zero)
                {
                    imageFilename = AddImage(iconHandle, ShouldDestroyIcon.No, canonicalName, folderState);

                }
            }
            return imageFilename;
        }

        /// <summary>
        /// Last resort: the shell's small icon for the file named by the canonical name. The icon
        /// does not depend on the folder state, which only selects the cache key.
        /// </summary>
        private string GetIconFromShell(string canonicalName, NodeStates folderState)
        {
            string imageFilename = "";
            IntPtr iconHandle = IntPtr.Zero;
            if (!String.IsNullOrEmpty(canonicalName))
            {
                iconHandle = GetShellIcon(canonicalName);

                if (iconHandle != IntPtr.Zero)
                {
                    imageFilename = AddImage(iconHandle, ShouldDestroyIcon.Yes, canonicalName, folderState);
                }
            }
            return imageFilename;
        }

        /// <summary>
        /// Returns the text after the last dot, or "_blank_" when there is none. A dot at index 0
        /// or 1 is ignored: "Form1.cs" gives "cs", while ".gitignore", "a.b" and "name." give
        /// "_blank_". A null name gives an empty string, not "_blank_".
        /// </summary>
        string GetExtension(string Name)
        {
            string extn = "";
            try
            {
                if (Name == null)
                {
                    extn = "";
                }
                else
                {
                    int Pos = Name.LastIndexOf(".");
                    if (Pos > 1)
                    {
                        extn = Name.Substring(Pos + 1);
                    }

                    if (extn == "")
                    {
                        extn = "_blank_";
                    }
                }
            }
            catch (Exception ex)
            {
                LogTrace("Error=" + ex.ToString());

            }
            return extn;
        }

        /// <summary>
        /// Tells ConstructBitmap whether this code owns the icon handle and must destroy it.
        /// </summary>
        private enum ShouldDestroyIcon { No, Yes }

        /// <summary>
        /// Turns an icon into an image file and returns its path, or an empty string on failure.
        /// The key is extension plus state, with quotes and dots removed. A key already in the
        /// cache returns the cached path; otherwise the file Key + ".gif" in the image folder is
        /// written if absent and then cached.
        /// </summary>
        private string AddImage(IntPtr iconHandle, ShouldDestroyIcon shouldDestroyIcon, string Path, NodeStates folderState)
        {
            string imageFilename = "";
            // Names the last step reached, so the trace shows where a failure happened; it still
            // reads ConstructBitmap while the file is written.
            string stage = "01";
            Bitmap bitmap = null;
            try
            {
                // A null path falls to the "_blank_" key.
                if (Path == null)
                {
                    Path = "_blank_";
                }

                // Key by inages extension and folder state
                string extn = "_blank_";
                // A path with no dot gets "_blank_", as GetExtension gives it, so the key is the
                // one that AddNodeToTreeView looks up.
                if (Path.LastIndexOf(".") >= 0)
                {
                    extn = GetExtension(Path).Replace("'", "");
                }
                string Key = string.Format("{0}_{1}", extn, folderState).Replace(".", "");

                if (iconHandle != IntPtr.Zero)
                {
                    stage = "ConstructBitmap";

                    // The bitmap is built before the cache check, so an owned icon handle is
                    // destroyed on every path. The finally block disposes the bitmap.
                    bitmap = ConstructBitmap(iconHandle, shouldDestroyIcon);

                    if (_imageList.ContainsKey(Key))
                    {

                        stage = " Get image from imagelist";
                        imageFilename = _imageList.GetByIndex(_imageList.IndexOfKey(Key)).ToString();
                        return imageFilename;
                    }


                    { // get image filename
                        string filenameTest = System.IO.Path.Combine(_imageListPath, Key + ".gif");

                        // An existing file is reused as it is, and in that case the key is not
                        // added to the cache.
                        if (!System.IO.File.Exists(filenameTest))
                        {
                            bitmap.Save(filenameTest);
                            _imageList.Add(Key, filenameTest);
                        }

                       imageFilename = filenameTest;
                    }
                }
            }
            catch (Exception ex)
            {
                LogTrace("Stage=" + stage + " " + ex.ToString());

            }
            finally
            {
                if (bitmap != null) bitmap.Dispose();
            }
            return imageFilename;
        }

        /// <summary>
        /// Copies the icon into a 32-bit ARGB bitmap of the icon's size so that its transparency is
        /// kept. Icon.FromHandle does not take ownership, so disposing the Icon leaves the handle
        /// alive, and DestroyIcon frees it when the caller owns it. A failed draw is logged and the
        /// bitmap is returned as created, or null if creating it failed.
        /// </summary>
        private Bitmap ConstructBitmap(IntPtr iconHandle, ShouldDestroyIcon shouldDestroyIcon)
        {
            Bitmap bitmap = null;

            if (iconHandle != IntPtr.Zero)
            {
                using (Icon icon = Icon.FromHandle(iconHandle))
                {
                    try
                    {
                        bitmap = new Bitmap(icon.Width, icon.Height, PixelFormat.Format32bppArgb);
                        using (Graphics g = Graphics.FromImage(bitmap))
                        {
                            g.DrawIcon(icon, 0, 0);
                        }
                    }
                    catch (Exception ex)
                    {
                        LogTrace("ConstructBitmap failed: Error=" + ex.ToString());

                    }
                    // destroy the icon if we created it.
                    if (shouldDestroyIcon == ShouldDestroyIcon.Yes)
                    {
                        DestroyIcon(iconHandle);
                    }

                }
            }
            return bitmap;
        }

        /// <summary>
        /// With attributes 0 and no SHGFI_USEFILEATTRIBUTES, the shell examines the named file
        /// itself. The returned hIcon is a new icon owned by the caller, which is why
        /// GetIconFromShell asks for it to be destroyed. An empty hIcon gives IntPtr.Zero.
        /// </summary>
        private IntPtr GetShellIcon(string fullFileName)
        {
            IntPtr iconHandle = IntPtr.Zero;

            if (!string.IsNullOrEmpty(fullFileName))
            {
                SHFILEINFO info = new SHFILEINFO();
                //SHGFI_ICON (0x000000100)     Retrieve the file's icon
                //SHGFI_SMALLICON (0x000000001) Retrieve the file's small icon
                uint flags =  0x000000100 | 0x000000001;
                uint fileattributes =  0;
                uint cbSizeFileInfo = (uint)Marshal.SizeOf(info);
                SHGetFileInfo(fullFileName, fileattributes, ref info, cbSizeFileInfo, flags);
                if (info.hIcon != IntPtr.Zero)
                {
                    // Create an icon from the icon handle
                    iconHandle = info.hIcon;
                }
            }
            return iconHandle;
        }

        /// <summary>
        /// The wide entry point matches the Unicode layout of SHFILEINFO.
        /// </summary>
        [DllImport("shell32.dll", CharSet = CharSet.Unicode, ExactSpelling = true, EntryPoint = "SHGetFileInfoW")]
        private static extern IntPtr SHGetFileInfo(
            string pszPath,
            uint dwFileAttributes,
            ref SHFILEINFO psfi,
            uint cbSizeFileInfo,
            uint uFlags
        );

        /// <summary>
        /// Returns a new icon handle for one image in an image list, or zero on failure.
        /// </summary>
        [DllImport("comctl32.dll", EntryPoint = "ImageList_GetIcon")]
        private static extern IntPtr ImageList_GetIcon(
            IntPtr imageListHandle, // IntPtr 
            int iconIndex,
            int flags
        );

        /// <summary>
        /// Frees the icons obtained from ImageList_GetIcon and SHGetFileInfo.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "DestroyIcon")]
        private static extern bool DestroyIcon(IntPtr hIcon);
        /// <summary>
        /// Field order and the fixed string sizes (260, the MAX_PATH value, and 80 characters)
        /// follow the native structure; cbSizeFileInfo passes its marshalled size.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        // CharSet must match CharSet of the Win32 function

        private struct SHFILEINFO
        {
            internal IntPtr hIcon;
            internal IntPtr iIcon;
            internal uint dwAttributes;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            internal string szDisplayName;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 80)]
            internal string szTypeName;
        };
    }
}
