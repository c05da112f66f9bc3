/*
 * Plain data holder pairing a chunk file name with an integer status code and exception text.
 */
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.IO.Compression;
using System.Net.Http;
using System.Security.Cryptography;

namespace WebSync
{
    class uploadfileSts
    {
        public string chunkfileName;
        public int statusCode;
        public string upldException;

    }

}
