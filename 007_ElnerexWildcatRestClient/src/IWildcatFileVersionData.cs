/*
 * Read-only fields of one file version: id, number and description as strings, plus creator and
 * creation date.
 */
using System;

namespace Elnerex.Wildcat.RestClient
{
    internal interface IWildcatFileVersionData
    {
        string VersionId { get; }
        string VersionNumber { get; }
        string VersionDescription { get; }
        string VersionCreatedBy { get; }
        DateTime VersionCreatedDate { get; }
    }
}
