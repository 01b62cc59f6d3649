/*
 * Converts objects to and from three byte or text forms: XML text through XmlSerializer,
 * BinaryFormatter byte arrays, and raw marshaled struct bytes through Marshal. Serializers return
 * their output, while deserializers write the result into a ref parameter. The XML and struct
 * readers take the target type from the object passed in, so that object must be non-null and of
 * the wanted type. Errors are caught and printed with Debug.Print, never thrown, so callers see a
 * fallback value instead: an empty string, null, an empty array, an unchanged object or false.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.Serialization.Formatters.Binary;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace WelsaLio._Serialization
{
    public static class modSerialize
    {
        // *****序列化方式是：Xml

        public static string _Serialize_Xml(object oObj, Encoding? oEncoding = null, bool includeNameSpace = false)
        {
            StreamWriter streamWriter = null;
            XmlSerializer xmlSerializer;
            MemoryStream memoryStream = null;
            XmlSerializerNamespaces xmlSerializerNamespace;
            string sTmp = string.Empty;
            try
            {
                if (oEncoding == null)
                    oEncoding = Encoding.Default;
                // The type comes from the runtime object, so a null argument throws here and the
                // method returns an empty string.
                xmlSerializer = new XmlSerializer(oObj.GetType());
                memoryStream = new MemoryStream();
                streamWriter = new StreamWriter(memoryStream, oEncoding);
                if (!includeNameSpace)
                {
                    xmlSerializerNamespace = new XmlSerializerNamespaces();
                    // Mapping the empty prefix to the empty namespace stops the serializer from
                    // adding its default xsi and xsd namespace declarations to the root element.
                    xmlSerializerNamespace.Add(string.Empty, string.Empty);
                    xmlSerializer.Serialize(streamWriter, oObj, xmlSerializerNamespace);
                }
                else
                {
                    xmlSerializer.Serialize(streamWriter, oObj);
                }
                // The buffer is decoded with the same encoding the writer used, so the returned
                // string matches the bytes that were written.
                sTmp = oEncoding.GetString(memoryStream.ToArray());
            }
            catch (Exception ex)
            {
                Debug.Print(ex.Message);
            }
            finally
            {
                if (streamWriter != null)
                {
                    streamWriter.Close();
                    streamWriter.Dispose();
                }
                if (memoryStream != null)
                {
                    memoryStream.Close();
                    memoryStream.Dispose();
                }
            }
            return sTmp;
        }
        /// <summary>
        /// The object passed in only supplies the type to build; if parsing fails, oObj keeps its
        /// original value.
        /// </summary>
        public static void _Deserialize_Xml(ref object oObj, string value)
        {
            XmlSerializer serializer = null;
            StringReader stringReader = null;
            XmlTextReader reader = null;
            try
            {
                serializer = new XmlSerializer(oObj.GetType());
                stringReader = new StringReader(value);
                reader = new XmlTextReader(stringReader);
                // With no resolver, the reader does not fetch external resources such as DTDs or
                // entities referenced by the input.
                reader.XmlResolver = null;

                oObj = serializer.Deserialize(reader);
            }
            catch (Exception ex)
            {
                Debug.Print(ex.Message);
            }
            // Each close sits in its own try, so a failure closing the reader still lets the
            // string reader be closed.
            try
            {
                if (reader != null)
                {
                    reader.Close();
                }
            }
            catch (Exception ex)
            {
                Debug.Print(ex.Message);
            }
            try
            {
                if (stringReader != null)
                {
                    stringReader.Close();
                    stringReader.Dispose();
                }
            }
            catch (Exception ex)
            {
                Debug.Print(ex.Message);
            }
        }

        // *****序列化方法:byte

        public static byte[] _Serialize_Byte(object oObj)
        {
            BinaryFormatter formattor;
            MemoryStream ms = null;

            // The empty start value is only returned if no exception occurs before the assignment
            // below; on failure the catch sets the result to null.
            byte[] vTmp = new byte[0];

            try
            {
                formattor = new BinaryFormatter();
                ms = new MemoryStream();
                formattor.Serialize(ms, oObj); //将数据对象的值以二进制格式写入到内存流变量里面
                vTmp = ms.ToArray();
            }
            catch (Exception ex)
            {
                vTmp = null;
                Debug.Print(ex.Message);
            }
            finally
            {
                if (ms != null)
                {
                    ms.Close();
                    ms.Dispose();
                }
            }
            return vTmp;
        }

        /// <summary>
        /// The result type is decided by the type information stored in the bytes, not by oObj; on
        /// failure oObj is left unchanged.
        /// </summary>
        public static void _Deserialize_Byte(ref object oObj, byte[] vArray)
        {
            BinaryFormatter formattor;
            MemoryStream ms = null;
            try
            {
                formattor = new BinaryFormatter();
                ms = new MemoryStream(vArray); //将MemoryStream实例化,是序列化的反向过程.可以将Byte类型的数组转化成MemoryStream类型
                oObj = formattor.Deserialize(ms);
            }
            catch (Exception ex)
            {
                Debug.Print(ex.Message);
            }
            finally
            {
                if (ms != null)
                {
                    ms.Close();
                    ms.Dispose();
                }
            }
            formattor = null;
            ms = null;
        }

        // *****序列化方法:struct

        public static byte[] _StructToByte(object oObj)
        {
            int size;
            IntPtr pt;
            // An empty array is returned when the size lookup, allocation or copy throws.
            byte[] vTmp = new byte[0];
            try
            {
                //获得结构体的大小
                size = Marshal.SizeOf(oObj);
                //分配结构体大小的内存空间
                pt = Marshal.AllocHGlobal(size);
                //将结构体拷到分配好的内存空间
                Marshal.StructureToPtr(oObj, pt, false);
                // The copy is of the unmanaged layout, so with Pack = 1 a struct of an int and a
                // short yields 6 bytes, while default alignment yields 8.
                vTmp = new byte[size];
                Marshal.Copy(pt, vTmp, 0, size);
                //释放内存空间
                Marshal.FreeHGlobal(pt);
            }
            catch (Exception ex)
            {
                Debug.Print(ex.Message);
            }
            return vTmp;
        }

        public static bool _StructFromByte(ref object oObj, byte[] vArray)
        {
            bool bTmp = false;
            IntPtr pt;
            int nLengthFromClass = 0;
            try
            {
                // SizeOf throws for null or non-marshalable objects; the empty catch leaves the
                // length at 0, so only an empty array can pass the check below.
                nLengthFromClass = Marshal.SizeOf(oObj);
            }
            catch (Exception ex)
            {
            }
            // The array must match the marshaled size exactly, so with Pack = 1 the int and short
            // struct needs 6 bytes, and 7 bytes returns false without touching oObj.
            if (nLengthFromClass == vArray.Length)
            {
                try
                {
                    //分配结构体大小的内存空间
                    pt = Marshal.AllocHGlobal(nLengthFromClass);
                    //将byte[]拷到分配好的内存空间
                    Marshal.Copy(vArray, 0, pt, nLengthFromClass);
                    //将内存空间转换为目标结构体
                    oObj = Marshal.PtrToStructure(pt, oObj.GetType());
                    //释放内存空间
                    Marshal.FreeHGlobal(pt);
                    // True is set only after both the copy and the conversion have completed.
                    bTmp = true;
                }
                catch (Exception ex)
                {
                    Debug.Print(ex.Message);
                }
            }
            return bTmp;
        }
    }
}
