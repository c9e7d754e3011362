/*
 * Keeps trace messages in memory: write appends each message as a line through a StreamWriter over
 * a MemoryStream, and getTraceContent returns all text written so far. A failed write is reported
 * to the global trace, unless this instance is the global trace itself.
 */
using System;
using System.IO;
using BeldeLix.Console.Resources.Configuration;



namespace BeldeLix.Console.Traces
{
    /// <summary>
    /// Trace conservée en mémoire.
    /// </summary>
    public class MemoryTrace : Trace
    {
        protected MemoryStream	_streamBuff;
        protected StreamWriter	_strmTraceWriter;

        #region ==================================================== | Construction
        public MemoryTrace()
        {
            _streamBuff = new System.IO.MemoryStream();
            _strmTraceWriter = new System.IO.StreamWriter(_streamBuff);
        }

        #endregion

        
        #region ==================================================== | Virtual & Abstract methods

        protected override bool write(string pstrMessage)
        {
            try{
                _strmTraceWriter.WriteLine( pstrMessage);	
                // Flushing pushes the writer's buffered text into _streamBuff, so getTraceContent,
                // which reads the stream's bytes, sees every message already written.
                _strmTraceWriter.Flush();
                return true;
            } catch (System.Exception pexc) {
                // Skipping the report when this instance is the global trace keeps the error from
                // being routed back into this same write.
                if(this != ((Trace) Config.GLOBALTRACE)) {   
                    ((Trace) Config.GLOBALTRACE).error(pexc);
                }
                return true;
            }
        }

        public virtual String getTraceContent(){
            // Reading from a copy of the bytes leaves _streamBuff's position untouched, so later
            // writes keep appending after earlier content.
            StreamReader	v_strmContentReader = new System.IO.StreamReader(
                new System.IO.MemoryStream(_streamBuff.ToArray()));
            string	v_strTempMessages = v_strmContentReader.ReadToEnd();
            v_strmContentReader.Close();
            return v_strTempMessages;
        }

        /// <summary>
        /// Retourne le type de la trace "memory"
        /// </summary>
        /// <returns>Memory</returns>
        public override string getTraceType()
        {
            return TraceCST.CSTTYPEMEMORY;
        }


        #endregion
    }
}
