/*
 * Wraps the framework's System.Xml.Serialization.XmlSerializer, which is why it is always fully
 * qualified here. It converts objects of type T to XML strings, files or streams, and back again.
 * LoadFromFile reads the whole file into a string and then hands it to Deserialize<T>(string).
 * TryDeserialize runs that same string path but reports failure as false instead of throwing.
 * Every method builds a new serializer for typeof(T), so T must be a type that XmlSerializer can
 * handle.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace BuilderLib.Core.IO
{
    public class XmlSerializer
    {
        public static T LoadFromFile<T>(string filename) 
        {
            FileStream fs = null;
            StreamReader sr = null;
            try
            {
                fs = new FileStream(filename, FileMode.Open, FileAccess.Read);
                sr = new StreamReader(fs);

                String SerializedObj = sr.ReadToEnd();

                // Closing here releases the file before parsing begins; the Dispose calls in
                // finally then only matter when reading throws.
                sr.Close();
                fs.Close();

                return Deserialize<T>(SerializedObj);
            }

            finally
            {
                if (fs != null) 
                    fs.Dispose();
                if (sr != null)
                    sr.Dispose();
            }
        }

        public static void SaveToFile<T>(T obj, string fileName)
        {
            System.Xml.Serialization.XmlSerializer xmlSerializer = new System.Xml.Serialization.XmlSerializer(typeof(T));
            // The path-based StreamWriter creates or overwrites the file. It is built before the
            // try, so a failed open leaves nothing to dispose.
            StreamWriter sw = new StreamWriter(fileName);

            try
            {
                xmlSerializer.Serialize(sw, obj);
                sw.Flush();
                sw.Close();
            }
            finally
            {
                if (sw != null)
                    sw.Dispose();
            }
        }

        public static string SerializeAsString<T>(T obj)
        {
            StreamReader sr = null;
            MemoryStream memStream = null;
            System.Xml.Serialization.XmlSerializer xmlSerializer = new System.Xml.Serialization.XmlSerializer(typeof(T));

            try
            {
                memStream = new MemoryStream();

                xmlSerializer.Serialize(memStream, obj);
                // Serialize leaves the position at the end of the stream; without rewinding,
                // ReadToEnd would return an empty string.
                memStream.Seek(0, SeekOrigin.Begin);
                sr = new StreamReader(memStream);
       
                return sr.ReadToEnd();
            }
            
            finally
            {
                if( sr != null )
                   sr.Dispose();

                if( memStream != null )
                   memStream.Dispose();
            }

        }

        /// <summary>
        /// The stream is rewound and returned undisposed, so the caller owns it and can pass it
        /// straight to Deserialize&lt;T&gt;(Stream).
        /// </summary>
        public static Stream SerializeAsStream<T>(T obj)
        {
            MemoryStream memStream = null;
            System.Xml.Serialization.XmlSerializer xmlSerializer = new System.Xml.Serialization.XmlSerializer(typeof(T));

           
                memStream = new MemoryStream();

                xmlSerializer.Serialize(memStream, obj);
                memStream.Seek(0, SeekOrigin.Begin);

                return memStream;
         
        }

        public static T Deserialize<T>(string xml)
        {
            System.IO.StringReader sr = null;
            System.Xml.Serialization.XmlSerializer xmlSerializer = new System.Xml.Serialization.XmlSerializer(typeof(T));
            try
            {
                sr = new StringReader(xml);
                return (T)xmlSerializer.Deserialize(System.Xml.XmlReader.Create(sr));
            }
            finally
            {
                    if( sr != null )
                    sr.Dispose();
            }
        }

        public static bool TryDeserialize<T>(string xml, out T obj)
    {
        bool success = true;
        
        try
        {
            obj = XmlSerializer.Deserialize<T>(xml);

        }
        catch
        {
            // Any exception is caught, including malformed XML or a null string rejected by
            // StringReader. obj becomes default(T), for example null for a class or 0 for int.
            obj = default(T);
            success = false;
        }

        return success;
    }

        public static T Deserialize<T>(Stream xml)
        {
                        System.Xml.Serialization.XmlSerializer xmlSerializer = new System.Xml.Serialization.XmlSerializer(typeof(T));
                        // Reading starts at the stream's current position, and the stream is left
                        // open for the caller.
                        return (T)xmlSerializer.Deserialize(xml);
        }
    }
}
