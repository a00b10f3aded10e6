/*
 * Wraps one MindManager marker group and turns its COM markers into the add-in's own data objects,
 * building a priority, progress, icon or plain Marker depending on each marker's type. Group and
 * Markers are rebuilt on every read. Each MapMarker taken from the group is released as soon as
 * its label and value have been copied. The reader owns the group object and releases it in
 * Dispose, and no member should be used after that.
 */
using Elnerex.AddInLibrary.Data;
using Elnerex.MindManager.Interop;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
namespace Elnerex.AddInLibrary.Controllers
{
    class GroupReader : IGroupReader, IGroupWriter, IDisposable
    {
        /// <summary>
        /// Owned COM group; Dispose(true) releases it and sets it to null.
        /// </summary>
        MapMarkerGroup m_group;
        internal GroupReader(MapMarkerGroup group)
        {
            m_group = group;
        }

        #region IGroupReader members

        public void Dispose()
        {
            Dispose(true);
        }

        #endregion
        public MarkersGroup Group { get { return GetGroup(); } }
        public IEnumerable<Marker> Markers { get { return GetMarkers(); } }

        /// <summary>
        /// Adds a marker of a custom icon made from the image (the same image gives the same icon).
        /// </summary>
        public IconMarker AddIconMarker(Stream image, string name)
        {
            // A null name becomes empty for both the icon and the marker label, and the icon is
            // keyed by a signature computed from the image stream.
            var icon = MindManager.Interop.Icon.Custom(CustomIcon.Signature(image), name ?? string.Empty);
            MapMarker marker = m_group.AddIconMarker(icon, name ?? string.Empty);
            try
            {
                return CreateMarker(marker) as IconMarker;
            }
            finally
            {
                // Released in finally after CreateMarker has copied its data, so the COM marker is
                // freed even if conversion throws.
                ComUtilities.Release(marker);
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                ComUtilities.Release(m_group);
                m_group = null;
            }
        }

        private MarkersGroup GetGroup()
        {
            return new MarkersGroup() { Id = m_group.GroupId, Name = m_group.Name };
        }

        private IEnumerable<Marker> GetMarkers()
        {
            var result = new List<Marker>();
            // An invalid group yields an empty list rather than an exception.
            if (m_group.IsValid)
            {
                result = m_group
                    .Cast<MapMarker>()
                    .Select(m =>
                        {
                            // Each marker is released right after conversion, and ToList runs the
                            // whole lazy chain so every one is released before returning. Invalid
                            // markers convert to null and are filtered out.
                            var marker = CreateMarker(m);
                            ComUtilities.Release(m);
                            m = null;
                            return marker;
                        }).Where(m => m != null).ToList();
            }
            return result;
        }

        private Marker CreateMarker(MapMarker marker)
        {
            Marker result = null;
            if (marker != null && marker.IsValid)
            {
                // SingleIcon and Icon types both become IconMarker, and any unlisted type falls
                // back to a plain Marker carrying only the label.
                switch (marker.Type)
                {
                    case MmMapMarkerGroupType.mmMapMarkerGroupTypePriority:
                        result = new PriorityMarker() { Name = marker.Label, Priority = MmUtils.GetPriority(marker).ToPriority() };
                        break;

                    case MmMapMarkerGroupType.mmMapMarkerGroupTypePercentageComplete:
                        result = new ProgressMarker() { Name = marker.Label, Progress = MmUtils.GetProgress(marker) };
                        break;

                    case MmMapMarkerGroupType.mmMapMarkerGroupTypeSingleIcon:
                    case MmMapMarkerGroupType.mmMapMarkerGroupTypeIcon:
                        result = new IconMarker() { Name = marker.Label, Signature = MmUtils.GetIconUniversalSignature(marker) };
                        break;

                    default:
                        result = new Marker() { Name = marker.Label };
                        break;
                }
            }
            return result;
        }
    }
}
