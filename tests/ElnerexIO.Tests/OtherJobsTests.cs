/*
 * Covers the smaller jobs of the IO library: a 4-byte hash computed over arrays and streams, an
 * HTML-to-RTF converter, a URL builder, and the failure paths of the read and write factories.
 * Files come from TestFiles, and failures are counted through RecordingLogger, which keeps only
 * exceptions.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Elnerex.IO.Grid;
using Elnerex.IO.Hash;
using Elnerex.IO.Utilities;
using Elnerex.IO.Utilities.Converters;
using Xunit;

namespace ElnerexIO.Tests
{
    public class OtherJobsTests
    {
        [Fact]
        public void HashOfBytesAndOfStreamAgree()
        {
            // Gives 40 fixed bytes; i * 7 + 3 wraps past 255 on the cast (i = 37 gives 262, which
            // becomes 6).
            var data = Enumerable.Range(0, 40).Select(i => (byte)(i * 7 + 3)).ToArray();
            // The lengths include an empty key and several uneven sizes.
            foreach (var length in new[] { 0, 5, 12, 27 })
            {
                var key = data.Take(length).ToArray();
                var fromBytes = new OneAtATimeHashUnsafe().ComputeHash(key);
                Assert.Equal(4, fromBytes.Length);
                // Both stream treatments, reading from a MemoryStream, must produce the same hash
                // as the byte-array overload.
                Assert.Equal(fromBytes, new OneAtATimeHashUnsafe(StreamTreatment.Leave).ComputeHash(new MemoryStream(key)));
                Assert.Equal(fromBytes, new OneAtATimeHashUnsafe(StreamTreatment.Copy).ComputeHash(new MemoryStream(key)));
            }
            // Keys that differ only by one trailing byte must hash differently.
            Assert.NotEqual(new OneAtATimeHashUnsafe().ComputeHash(data.Take(27).ToArray()), new OneAtATimeHashUnsafe().ComputeHash(data.Take(26).ToArray()));
        }

        [Fact]
        public void HtmlNoteBecomesRtfWithItsMarks()
        {
            const string html = "<html><body><p>Plain <b>bold</b> <i>italic</i> <u>under</u><br>next line</p>" +
                "<ul><li>apple</li></ul><ol><li>first</li><li>second</li></ol><p><a href=\"https://example.com\">site</a> caf\u00e9</p></body></html>";
            var output = new MemoryStream();
            // Convert reads all of Input and writes the RTF into Output synchronously, so output
            // can be read right after.
            new HTMLToRTFFormatConverter { Input = new MemoryStream(Encoding.UTF8.GetBytes(html)), Output = output }.Convert();
            var rtf = Encoding.ASCII.GetString(output.ToArray());

            Assert.StartsWith(@"{\rtf1", rtf);
            Assert.Contains(@"Plain {\b bold} {\i italic} {\ul under}\line next line\par", rtf);
            // A bulleted item starts with the \'b7 escape; numbered items get "1.", "2." followed
            // by a tab.
            Assert.Contains(@"\'b7}\tab apple\par", rtf);
            Assert.Contains(@"1.\tab first\par", rtf);
            Assert.Contains(@"2.\tab second\par", rtf);
            // The link becomes an RTF HYPERLINK field whose shown text is underlined and coloured.
            Assert.Contains(@"{\field{\*\fldinst{HYPERLINK ""https://example.com""}}{\fldrslt{\ul\cf1 site}}} caf\u233?\par", rtf);
        }

        [Fact]
        public void UrlQueryBuilderJoinsPathsAndQueries()
        {
            // The builder converts to string on assignment. Path parts are joined with "/", and
            // the space in the query value is left unencoded. The empty value, passed with true,
            // is written as "null", and the single-argument item is appended as given.
            string url = new UrlQueryBuilder("https://host/api").AppendPath("v1", "items").AppendQueryItem("q", "a b")
                .AppendQueryItem("empty", "", true).AppendQueryItem("raw=1");
            Assert.Equal("https://host/api/v1/items?q=a b&empty=null&raw=1", url);
        }

        [Fact]
        public async Task UnknownOrBadFilesTakeTheErrorPaths()
        {
            var binary = TestFiles.Path("data.bin");
            File.WriteAllBytes(binary, new byte[] { 0, 1, 2, 0, 255 });
            // A file with no recognised extension gets no format, and neither does a name with no
            // extension at all.
            Assert.Null(ReadFactory.GetFormat(binary));
            Assert.Null(ReadFactory.GetFormat("no-extension"));

            var empty = TestFiles.Path("empty.xlsx");
            File.WriteAllBytes(empty, new byte[0]);
            // A zero-byte .xlsx still maps to Excel, so the failure only appears at
            // InitializeAsync.
            Assert.Equal(ReadFormat.Excel, ReadFactory.GetFormat(empty));
            var logger = new RecordingLogger();
            using (var reader = ReadFactory.BuildReader(ReadFormat.Excel, empty, logger))
            {
                // The failed open returns false, leaves Sheets empty and logs exactly one
                // exception.
                Assert.False(await reader.InitializeAsync());
                Assert.Empty(reader.Sheets);
            }
            Assert.Single(logger.Exceptions);

            // An undefined enum value makes the factory return null rather than a writer.
            Assert.Null(WriterFactory.BuildWriter((WriteFormat)7, TestFiles.Path("x.xlsx"), logger));
            // A file is used in place of a folder, so the output path cannot be created; the
            // writer is still built, FinalizeAsync returns false, and a second exception is
            // logged.
            var notAFolder = TestFiles.Path("file");
            File.WriteAllText(notAFolder, "a file, not a folder");
            using (var writer = WriterFactory.BuildWriter(WriteFormat.Excel, Path.Combine(notAFolder, "x.xlsx"), logger))
            {
                writer.Initialize("Map", false);
                writer.SetCellTextValue(0, 0, "a");
                Assert.False(await writer.FinalizeAsync(CancellationToken.None));
            }
            Assert.Equal(2, logger.Exceptions.Count);
        }
    }
}
