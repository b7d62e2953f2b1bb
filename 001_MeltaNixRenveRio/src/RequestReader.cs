using System;
using System.Web;
using System.IO;

namespace MeltaNix.RenveRio {
	/// <summary>
	/// Class for reading request
	/// </summary>
	internal class RequestReader
	{

    Upload Upload;
    //used for read portion of bytes from HTTP Stream
    private byte[] temp;

    //length of request body (current request length)
    internal long contentLength = 0;
    //position in the request body stream
    internal long contentPosition = 0;
    //indicates the first portion
    private bool FirstPortion = true;

    public RequestReader(Upload wu)
      {
      Upload = wu;
      temp = new byte[wu.Environment.ChunkSize];
      }

    /// <summary>
    /// Set content length
    /// </summary>
    internal void SetContentLength()
      {
      contentLength = GetContentLength();
      }
    
    /// <summary>
    /// return true if client is connected
    /// </summary>
    /// <returns>result (true/false)</returns>
    internal bool IsClientConnected()
      {
      //if client is disconnected
      if(!Upload._WorkerRequest.IsClientConnected())
        {
        //that`s all
        this.Upload._UploadComplete = true;
        //check for status object
        if(this.Upload.Status != null)
          this.Upload.Status._State = UploadState.Cancelled;
        //return false
        return false;
        }
      //client is connected
      return true;
      }



    /// <summary>
    /// Read any data from the HTTP stream and save it to the buffer
    /// </summary>
    /// <returns>number of bytes read into the buffer</returns>
    /// <param name="buffer">buffer that hold data</param>
    internal int ReadEntityBody(ref byte[] buffer)
      {
    
      //return 0 if client isn`t connected, with nothing left in the buffer
      if(!IsClientConnected())
        {
        buffer = new byte[0];
        return 0;
        }
      
      if(FirstPortion == true)
        {
        buffer = Upload._WorkerRequest.GetPreloadedEntityBody();
        if(buffer == null)
          {
          buffer = new byte[0];
          ReadPortion(ref buffer);
          }
        else
          contentPosition+=buffer.Length;
        FirstPortion = false;
        }
      else
        {
        ReadPortion(ref buffer);
        }

      if(contentPosition >= contentLength)
        Upload._UploadComplete = true;

      return buffer.Length;

      }
    
    /// <summary>
    /// Read portion
    /// </summary>
    private int ReadPortion(ref byte[] buffer)
      {
      int ByteCount = 0;
      int PortionSize = this.Upload.Environment.ChunkSize;
      int GetBytes = 0;

      //this line is necessary for buffer size
      if((this.contentLength-this.contentPosition) < this.Upload.Environment.ChunkSize)
        PortionSize = (int)(this.contentLength-this.contentPosition);
      
      if(PortionSize != buffer.Length)
        buffer = new Byte[PortionSize];

      while(ByteCount < PortionSize)
        {
        //check whether the client is connected; only the bytes read so far are handed on
        if(!IsClientConnected())
          {
          Array.Resize(ref buffer, ByteCount);
          return 0;
          }
        
        GetBytes = Upload._WorkerRequest.ReadEntityBody(temp,PortionSize - ByteCount);
        //the request body ended before the declared content length
        if(GetBytes <= 0)
          {
          Array.Resize(ref buffer, ByteCount);
          this.Upload._UploadComplete = true;
          if(this.Upload.Status != null)
            this.Upload.Status._State = UploadState.Cancelled;
          return 0;
          }
        Buffer.BlockCopy(temp,0,buffer,ByteCount,GetBytes);
        ByteCount+=GetBytes;
        }
      
      this.contentPosition+=PortionSize;
      return PortionSize;

      }

    /// <summary>
    /// Get content length from request headers
    /// </summary>
    /// <returns>length</returns>
    private long GetContentLength()
      {
      
      string length = Upload._WorkerRequest.GetKnownRequestHeader(HttpWorkerRequest.HeaderContentLength);
      
      if(length != null)
        return Int64.Parse(length);
      else
        return 0;

      }


     /// <summary>
     /// Dispose
     /// </summary>
    public void Dispose()
      {
      Upload = null;
      }

  }
}
