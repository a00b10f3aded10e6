/*
 * Builds the relative URLs for gallery requests: item contents, a fixed or dynamic image, and the
 * filtered item list. Every path is formatted with the invariant culture, and query items are
 * appended through UrlQueryBuilder, which produces the final string.
 */
using System;
using System.Globalization;

namespace Elnerex.Wildcat.RestClient
{
    internal static class MftRequestsUrls
    {
        /// <summary>
        /// Appends "/contents" to the item reference; for example, "abc" gives "abc/contents".
        /// </summary>
        public static string GetContentUrl(string itemRef)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}/contents", itemRef);
        }

        public static string GetImageUrl(string itemRef, string imageType)
        {
            var urlBuilder = new UrlQueryBuilder(string.Format(CultureInfo.InvariantCulture, "{0}/image", itemRef));
            urlBuilder.AppendQueryItem("imageType={0}", imageType);

            return urlBuilder.Url;
        }

        /// <summary>
        /// Always asks for a dynamic image and adds at most one size item.
        /// </summary>
        public static string GetDynamicImageUrl(string itemRef, int width, int height)
        {
            var urlBuilder = new UrlQueryBuilder(string.Format(CultureInfo.InvariantCulture, "{0}/image", itemRef));
            urlBuilder.AppendQueryItem("imageType=dynamic");

            // Width takes priority: with width 200 and height 100, only the width item is added.
            // When both values are zero or negative, no size item is sent.
            if (width > 0)
            {
                urlBuilder.AppendQueryItem("width={0}", width.ToString(CultureInfo.InvariantCulture));
            }
            else if (height > 0)
            {
                urlBuilder.AppendQueryItem("heigh={0}", height.ToString(CultureInfo.InvariantCulture));
            }

            return urlBuilder.Url;
        }

        /// <summary>
        /// Each filter is added only when it is neither null nor empty, so passing nothing gives
        /// the bare "items" path.
        /// </summary>
        public static string GetItemsUrl(string productType, string galleryType, string locale, string itemType,
                                         string parentCategoryRef)
        {
            var urlBuilder = new UrlQueryBuilder("items");

            if (!String.IsNullOrEmpty(productType))
            {
                urlBuilder.AppendQueryItem("productType={0}", productType);
            }

            if (!String.IsNullOrEmpty(galleryType))
            {
                urlBuilder.AppendQueryItem("galleryType={0}", galleryType);
            }

            if (!String.IsNullOrEmpty(locale))
            {
                urlBuilder.AppendQueryItem("locale={0}", locale);
            }

            if (!String.IsNullOrEmpty(itemType))
            {
                urlBuilder.AppendQueryItem("itemType={0}", itemType);
            }

            if (!String.IsNullOrEmpty(parentCategoryRef))
            {
                // The parent category reference is sent under the key itemRef.
                urlBuilder.AppendQueryItem("itemRef={0}", parentCategoryRef);
            }

            return urlBuilder.Url;
        }
    }
}
