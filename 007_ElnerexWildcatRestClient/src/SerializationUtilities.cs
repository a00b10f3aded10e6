/*
 * Writes an object to a file as JSON and reads it back with DataContractJsonSerializer, so the
 * target type's data contract attributes decide which members are stored. Neither method throws.
 * Errors are logged through LogRecord and reported as false or null.
 */
using System;
using System.IO;
using System.Runtime.Serialization.Json;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Utility functions for Serialization
    /// </summary>
    public static class SerializationUtilities
    {
        /// <summary>
        /// Serialize the object
        /// </summary>
        /// <returns>True if successful, or otherwise</returns>
        public static bool Serialize<T>(string filePath, T graph)
            where T : class
        {
            bool retval = true;
            Stream stream = null;
            try
            {
                DataContractJsonSerializer ser = new DataContractJsonSerializer(typeof(T));
                // FileMode.Create replaces any existing file, and the stream is closed in finally
                // whether or not WriteObject succeeds.
                stream = File.Open(filePath, FileMode.Create);
                ser.WriteObject(stream, graph);
            }
            catch (Exception ex)
            {
                // The logged text reads "SerializationUtilities.Serialize<T>() exception: , "
                // followed by the exception message, because Append adds its delimiter by default.
                new LogRecord().Initialize("SerializationUtilities.Serialize<T>() exception: ")
                .Append(ex.Message).LogError();
                retval = false;
            }
            finally
            {
                if (stream != null) stream.Close();
            }
            return retval;
        }

        /// <summary>
        ///   打开文件流并用DataContractJsonSerializer 反序列化。 如果反序列化失败就输出反序列化失败的信息并返回空。 如果反序列化成功， 读取文件的时候将文件关闭。
        /// </summary>
        public static T Deserialize<T>(string filePath)
        where T : class
        {
            T graph = default(T);
            Stream stream = null;
            try
            {
                DataContractJsonSerializer ser = new DataContractJsonSerializer(typeof(T));
                stream = File.Open(filePath, FileMode.Open);
                // The as cast also returns null when the stored object is not a T, so a null
                // result does not always mean an error was logged.
                graph = ser.ReadObject(stream) as T;
            }
            catch (Exception ex)
            {
                new LogRecord().Initialize("SerializationUtilities.Deserialize<T>() exception: ")
                .Append(ex.Message).LogError();
            }
            finally
            {
                if (stream != null) stream.Close();
            }
            return graph;
        }
    }
}
