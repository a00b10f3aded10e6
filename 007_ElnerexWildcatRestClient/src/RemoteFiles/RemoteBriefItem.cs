/*
 * Breaks a remote item URL into drive id, item id and the path of ids between them. The
 * constructor keeps the whole URL as Id and parses it once. Ids and RawParentId are computed on
 * each read from what Initialize stored. A URL that fails to parse, or makes parsing throw,
 * becomes the raw item id.
 */
using System;
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class RemoteBriefItem : RemoteBase
    {
        public RemoteBriefItem(string url) : base(url)
        {
            Initialize(url);
        }

        public enum EmjType
        {
            File,
            Folder
        }
        public EmjType Type { get; set; }

        // The original item id
        public string RawItemId { get; private set; }

        // The original drive id 
        public string RawDiskId { get; private set; }

        /// <summary>
        /// With a path of two or more ids the parent is the second to last, e.g. Path [a, b] gives
        /// a; otherwise the drive id (null when the URL had no segments).
        /// </summary>
        public string RawParentId => Path?.Count >= 2 ? Path[Path.Count - 2] : RawDiskId;


        // The collection contains ids
        // For drive, this collection start with drive id
        public List<string> Ids
        {
            get
            {
                // Built fresh on every read, so changes to the returned list are not kept.
                List<string> ids = new List<string>();
                if (!string.IsNullOrEmpty(RawDiskId))
                {
                    ids.Add(RawDiskId);
                }
                if (Path?.Count > 0)
                {
                    ids.AddRange(Path);
                }
                else if (!string.IsNullOrEmpty(RawItemId))
                {
                    ids.Add(RawItemId);
                }
                return ids;
            }
        }

        // Path info within a disk
        private List<string> Path { get; set; }

        /// <summary>
        /// Trace for host "d1" and segments [a, b]: RawDiskId d1, RawItemId b, Path [a, b], Ids
        /// [d1, a, b]. With one segment a: RawItemId a, Path stays null, Ids [d1, a].
        /// </summary>
        private void Initialize(string url)
        {
            try
            {
                RemoteFileUrl remoteUrl = new RemoteFileUrl(url);
                if (remoteUrl.IsValid)
                {
                    if (remoteUrl.Segments.Count == 0)
                    {
                        // With no segments the host itself is the item and no drive id is set.
                        RawItemId = Uri.UnescapeDataString(remoteUrl.Host);
                    }
                    else
                    {
                        RawItemId = Uri.UnescapeDataString(remoteUrl.Segments[remoteUrl.Segments.Count - 1]);
                        RawDiskId = Uri.UnescapeDataString(remoteUrl.Host);

                        if (remoteUrl.Segments.Count > 1)
                        {
                            Path = new List<string>();
                            foreach (var item in remoteUrl.Segments)
                            {
                                Path.Add(Uri.UnescapeDataString(item));
                            }
                        }
                    }
                }
                else
                {
                    RawItemId = url;
                }
            }
            catch (Exception)
            {
                RawItemId = url;
            }
        }
    }
}
