/*
 * Declares a contract for a numbered, named item that can be renamed, played, stopped and given
 * string metadata.
 */
using System.Collections.Generic;

namespace RaldaLiaPrototypes
{
    public interface IPackager
    {
        int Id { get; }
        string Name { get; }
        bool InternallyTriggered { get; }
        bool Enabled { get; }

        /// <summary>
        /// Takes many entries at once; the overload below takes one key.
        /// </summary>
        void SetMetadata(Dictionary<string, string> metadata);
        void SetMetadata(string key, string value);
        
        string GetMetadata(string key);
        

        void Rename(string name);
        void Play();
        void Stop();
   
    }
}
