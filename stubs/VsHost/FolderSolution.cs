// Stand-in for the Visual Studio host, for BelveNex.SolutionEnumerator's example and tests.
// It is not Visual Studio: it builds a small solution from a folder on disk and answers, as the
// IDE would, the calls that EnumerateSolution makes. The DTE2 it hands out is a proxy that serves
// only the OLE IServiceProvider; the SVsSolution service is the solution's IVsHierarchy.
//   folder                  -> the solution
//   each sub-folder of it   -> a project (its own hierarchy, nested under a placeholder item)
//   folders and files below -> folders and files of the project; loose files of the solution
// Names that start with "." are hidden: the visible-child properties pass them over.
// Every item shows one blank icon, handed out as an icon handle that the hierarchy keeps.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using EnvDTE80;
using Microsoft.VisualStudio;
using Microsoft.VisualStudio.Shell.Interop;
using IOleServiceProvider = Microsoft.VisualStudio.OLE.Interop.IServiceProvider;

namespace VsHost
{
    /// <summary>The host's DTE2: a proxy that answers IServiceProvider.QueryService for SVsSolution.</summary>
    public class FolderSolution : RealProxy, IRemotingTypeInfo
    {
        private readonly FolderHierarchy _solution;

        private FolderSolution(string folder) : base(typeof(DTE2))
        {
            _solution = new FolderHierarchy(new DirectoryInfo(folder), true);
        }

        /// <summary>Opens the folder as a solution and returns the host's DTE2 for it.</summary>
        public static DTE2 Open(string folder)
        {
            return (DTE2)new FolderSolution(folder).GetTransparentProxy();
        }

        public string TypeName { get; set; }

        public bool CanCastTo(Type fromType, object o)
        {
            return fromType == typeof(DTE2) || fromType == typeof(IOleServiceProvider);
        }

        public override IMessage Invoke(IMessage msg)
        {
            var call = (IMethodCallMessage)msg;
            if (call.MethodName != "QueryService")
            {
                return new ReturnMessage(new NotSupportedException(call.MethodName), call);
            }
            var service = (Guid)call.Args[0];
            var ppvObject = IntPtr.Zero;
            int hr = VSConstants.E_NOINTERFACE;
            if (service == typeof(SVsSolution).GUID)
            {
                ppvObject = Marshal.GetIUnknownForObject(_solution);
                hr = VSConstants.S_OK;
            }
            return new ReturnMessage(hr, new object[] { call.Args[0], call.Args[1], ppvObject }, 3, call.LogicalCallContext, call);
        }
    }

    /// <summary>
    /// One hierarchy (the solution, or a project) over a folder. Item ids count from 1 in the order
    /// the walk of the folder meets them; the root is VSITEMID_ROOT. The solution boxes item ids as
    /// int and projects as uint, as hierarchies in the IDE differ in that, so the end of a child list
    /// comes back as int -1 from the one and as the uint nil id from the other.
    /// </summary>
    public class FolderHierarchy : IVsHierarchy
    {
        private readonly bool _isSolution;
        private readonly List<FileSystemInfo> _items = new List<FileSystemInfo>();
        private readonly Dictionary<uint, uint[]> _children = new Dictionary<uint, uint[]>();
        private readonly Dictionary<uint, FolderHierarchy> _nested = new Dictionary<uint, FolderHierarchy>();
        private readonly FileSystemInfo _root;
        private static readonly IntPtr s_iconHandle = new System.Drawing.Bitmap(16, 16).GetHicon();

        public FolderHierarchy(DirectoryInfo folder, bool isSolution)
        {
            _root = folder;
            _isSolution = isSolution;
            Add(VSConstants.VSITEMID_ROOT, folder);
        }

        private void Add(uint parent, DirectoryInfo folder)
        {
            var ids = new List<uint>();
            foreach (var entry in folder.GetFileSystemInfos().OrderBy(e => e.Name, StringComparer.Ordinal))
            {
                _items.Add(entry);
                uint id = (uint)_items.Count;
                ids.Add(id);
                if (entry is DirectoryInfo sub)
                {
                    if (_isSolution)
                        _nested[id] = new FolderHierarchy(sub, false);
                    else
                        Add(id, sub);
                }
            }
            _children[parent] = ids.ToArray();
        }

        private FileSystemInfo Item(uint itemid)
        {
            if (itemid == VSConstants.VSITEMID_ROOT) return _root;
            return itemid >= 1 && itemid <= _items.Count ? _items[(int)itemid - 1] : null;
        }

        private static bool IsVisible(FileSystemInfo item)
        {
            return !item.Name.StartsWith(".");
        }

        private object Box(uint itemid)
        {
            return _isSolution ? (object)unchecked((int)itemid) : itemid;
        }

        private uint Next(uint[] list, int from, bool visibleOnly)
        {
            for (int i = from; i < list.Length; i++)
                if (!visibleOnly || IsVisible(Item(list[i]))) return list[i];
            return VSConstants.VSITEMID_NIL;
        }

        public int GetProperty(uint itemid, int propid, out object pvar)
        {
            pvar = null;
            var item = Item(itemid);
            if (item == null) return VSConstants.E_INVALIDARG;
            switch ((__VSHPROPID)propid)
            {
                case __VSHPROPID.VSHPROPID_TypeGuid:
                    pvar = item is DirectoryInfo ? VSConstants.GUID_ItemType_PhysicalFolder : VSConstants.GUID_ItemType_PhysicalFile;
                    return VSConstants.S_OK;
                case __VSHPROPID.VSHPROPID_Name:
                    pvar = item.Name;
                    return VSConstants.S_OK;
                case __VSHPROPID.VSHPROPID_ExtObject:
                    pvar = item.FullName;
                    return VSConstants.S_OK;
                case __VSHPROPID.VSHPROPID_IconHandle:
                case __VSHPROPID.VSHPROPID_OpenFolderIconHandle:
                    pvar = s_iconHandle.ToInt64();
                    return VSConstants.S_OK;
                case __VSHPROPID.VSHPROPID_FirstChild:
                case __VSHPROPID.VSHPROPID_FirstVisibleChild:
                    _children.TryGetValue(itemid, out var children);
                    pvar = Box(Next(children ?? new uint[0], 0, propid == (int)__VSHPROPID.VSHPROPID_FirstVisibleChild));
                    return VSConstants.S_OK;
                case __VSHPROPID.VSHPROPID_NextSibling:
                case __VSHPROPID.VSHPROPID_NextVisibleSibling:
                    var siblings = _children.Values.FirstOrDefault(list => list.Contains(itemid)) ?? new uint[0];
                    pvar = Box(Next(siblings, Array.IndexOf(siblings, itemid) + 1, propid == (int)__VSHPROPID.VSHPROPID_NextVisibleSibling));
                    return VSConstants.S_OK;
            }
            return VSConstants.DISP_E_MEMBERNOTFOUND;
        }

        public int GetNestedHierarchy(uint itemid, ref Guid iidHierarchyNested, out IntPtr ppHierarchyNested, out uint pitemidNested)
        {
            ppHierarchyNested = IntPtr.Zero;
            pitemidNested = VSConstants.VSITEMID_NIL;
            if (!_nested.TryGetValue(itemid, out var project)) return VSConstants.E_FAIL;
            ppHierarchyNested = Marshal.GetIUnknownForObject(project);
            pitemidNested = VSConstants.VSITEMID_ROOT;
            return VSConstants.S_OK;
        }

        public int GetCanonicalName(uint itemid, out string pbstrName)
        {
            pbstrName = Item(itemid)?.FullName;
            return pbstrName == null ? VSConstants.E_INVALIDARG : VSConstants.S_OK;
        }

        public int SetSite(Microsoft.VisualStudio.OLE.Interop.IServiceProvider psp) => VSConstants.E_NOTIMPL;
        public int GetSite(out Microsoft.VisualStudio.OLE.Interop.IServiceProvider ppSP) { ppSP = null; return VSConstants.E_NOTIMPL; }
        public int QueryClose(out int pfCanClose) { pfCanClose = 1; return VSConstants.S_OK; }
        public int Close() => VSConstants.S_OK;
        public int GetGuidProperty(uint itemid, int propid, out Guid pguid) { pguid = Guid.Empty; return VSConstants.DISP_E_MEMBERNOTFOUND; }
        public int SetGuidProperty(uint itemid, int propid, ref Guid rguid) => VSConstants.E_NOTIMPL;
        public int SetProperty(uint itemid, int propid, object var) => VSConstants.E_NOTIMPL;
        public int ParseCanonicalName(string pszName, out uint pitemid) { pitemid = VSConstants.VSITEMID_NIL; return VSConstants.E_NOTIMPL; }
        public int Unused0() => VSConstants.E_NOTIMPL;
        public int AdviseHierarchyEvents(IVsHierarchyEvents pEventSink, out uint pdwCookie) { pdwCookie = 0; return VSConstants.E_NOTIMPL; }
        public int UnadviseHierarchyEvents(uint dwCookie) => VSConstants.E_NOTIMPL;
        public int Unused1() => VSConstants.E_NOTIMPL;
        public int Unused2() => VSConstants.E_NOTIMPL;
        public int Unused3() => VSConstants.E_NOTIMPL;
        public int Unused4() => VSConstants.E_NOTIMPL;
    }
}
