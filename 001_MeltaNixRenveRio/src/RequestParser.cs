using System;
using System.IO;
using System.Text;
using System.Web;

namespace MeltaNix.RenveRio {
	/// <summary>
	/// RequestParser class
	/// </summary>
	internal class RequestParser
	{       
	  //first buffer
    private byte[] buffer;
    //first portion
    private byte[] portion1;
    //second portion
    private byte[] portion2;
    //boundary
    private byte[] boundary;
    //size of first and second portions
    private int PortionSize;
    //length of boundary
    private int BoundaryLength;
    //return value when read into the buffer
    private int RetValue;
    //boundary will be found only if the boundary was read into the first portion
    private bool BoundaryFounded;

    //to support Microsoft IIS (upload data is temporary copy to other stream)
    private MemoryStream streamForIIS;

    //these variables used by parsing mechanism
    private int ParsePosRequest = 0;															//position in the request body 
    private int ParsedPos = 0;																			//beginning position which is not parsed yet
    private byte BeginOfBoundary = 45;															//first byte of boundary
    private string strTemp;																					//used in parsing to store temporary string
    private bool LastBoundary = false;	//used by GetLine & ParseBoundary to indicate last boundary

    //upload object
    private Upload Upload;
    
    //encoding. used to get strings from request body
    private Encoding ContentEncoding = Encoding.UTF8;
    //iis encoding (ASCII)
    private Encoding IISEncoding = Encoding.ASCII;
    //number of hyphens
    private int CountHyphen = 0;
      
    private int BeginSearchBoundary;
    private int find;
    private int prevStep;

    private bool FirstPortion = true;																//flags variables
    private bool FileUploaded = false;
    private bool ProcessingFile = false;
    private bool ElementCreated = false;
    
    //fileds' variables
    internal string name = null;
    internal string clientFilename = null;
    internal string clientFilepath = null;
    internal string contentType = null;
    internal string ElementValue = "";
    
    //add rejected files support
    private bool bRejectedFile = false;

    /// <summary>
    /// Constructor
    /// </summary>
    public RequestParser(Upload wu)
      {
      Upload = wu;
      PortionSize = wu.Environment._chunkSize;
      }

    /// <summary>
    /// read entity body (request body)
    /// </summary>
    /// <returns>read result: if success - number of bytes read into the buffer</returns>
    private int ReadRequestBody()
      {
      //if it is first portion
      if(FirstPortion == true)
        {
        //don't change the value of the first portion
        FirstPortion = false;
        //just read into the first portion
        return Upload._Reader.ReadEntityBody(ref buffer);
        }
        
      //if it isn't the first portion
      RetValue = Upload._Reader.ReadEntityBody(ref portion1);
      //move pointer "buffer" (set buffer pointer to first portion)
      buffer = portion1;
      //return read result
      return RetValue;

      }

    /// <summary>
    /// determines whether the boundary located in the buffer
    /// </summary>
    /// <returns>result (true/false)</returns>
    /// <param name="Find">Find - position that we want to check (maybe position of boundary - maybe not)</param>
    private bool IsBoundary(int Find)
      {
  	  //if the buffer is different that boundary then return false
      if(!Utils.ArraysEqual(boundary,0,buffer,Find,BoundaryLength))
        return false;
        
      //the buffer is equal to boundary - return true now
      return true;
      
      }

    /// <summary>
    /// determines whether the boundary located on two portions: portion1 and portion2
    /// </summary>
    /// <returns>result (true/false)</returns>
    /// <param name="Find">Find - position that we want to check (maybe position of boundary - maybe not)</param>
    private bool IsBoundaryInPortions(int Find)
      {
 
      //if length of first part up to the end of the consumed buffer - is different that boundary then return false
      if(!Utils.ArraysEqual(boundary,0,buffer,Find,buffer.Length-Find))
        return false;

      //first part is equal to boundary - but maybe the second part is different!
      if(!Utils.ArraysEqual(boundary,buffer.Length-Find,portion2,0,BoundaryLength - (buffer.Length-Find)))
        return false;

      //yes both parts are equal to boundary - return true now      
      return true;
      
      }

    /// <summary>
    /// determines how many hyphen in the beginning of boundary 
    /// </summary>
    /// <returns>hyphen count</returns>
    /// <param name="data">boundary</param>
    private int GetCountHyphen(byte[] data)
      {

      int ret = 0;
      
      for(int i=0;i<data.Length;i++)
        {
        if(data[i] != 45)
          break;
        ret++;
        }
        
      return ret;
      
      }    


    /// <summary>
    /// Boudnary is located on two portions - so we add the second portion into the memory (portion2 will be overwritten)
    /// </summary>
    private void AddBoundaryPortion()
      {

      //if the buffer is portion2 then we need to replace variables
      //because this variables have only different names, but it indicate to one buffer
      if(buffer == portion2)
        {
        byte[] temp = portion1;
        portion1 = portion2;
        portion2 = temp;
        }

      Upload._Reader.ReadEntityBody(ref portion2);

      }


    /// <summary>
    /// Process program when the new file found in the body
    /// </summary>
    private void CreateNewUploadedFile(int EndPosition)
      {
      
      //write block to file
      Upload._Writer.Add(buffer,ParsedPos,EndPosition);
      bool StreamBased = false;
      
      if(Upload.Environment.SaveDirectlyTo == "")
        StreamBased = true;
      
      //this for rejected files
      if(bRejectedFile == true)
        {
        RejectedFile _RejectedFile = new RejectedFile(0,clientFilepath,contentType);
        Upload.RejectedFiles.AddFile(name,_RejectedFile);
        streamForIIS.Write(IISEncoding.GetBytes("\r\n"),0,2);
        clientFilename = null;
        FileUploaded = true;
        return;
        }
      
      TemporaryFile TempFile = Upload._Writer.GetTemporaryFile();

      //add to collection
      UploadedFile File = new UploadedFile(StreamBased,TempFile.GetFilepath(),Upload);
      File._ContentType = contentType;
      File._ClientFileName = clientFilepath;
      File._Length = TempFile.GetStream().Length;
      File._temporaryFileName = TempFile.GetFilepath();

      TempFile.CloseStream();
      Upload.UploadedFiles.AddFile(name,File);
      Upload._Form.Add(name,"This file was uploaded by MeltaNix.RenveRio");
      byte[] uploadedNote = IISEncoding.GetBytes("This file was uploaded by MeltaNix.RenveRio\r\n");
      streamForIIS.Write(uploadedNote,0,uploadedNote.Length);
      clientFilename = null;
      FileUploaded = true;

      
      }

    /// <summary>
    /// Process program when the new form element found
    /// </summary>
    private void CreateFormElementValue(int EndPosition)
      {

      AddFormElementPart(EndPosition);
      //use a successfull end! an empty value is not added, but its part keeps its end in the request
      if(ElementValue == "")
        {
        if(name != null)
          {
          streamForIIS.Write(IISEncoding.GetBytes("\r\n"),0,2);
          ElementCreated = true;
          }
        return;
        }

      streamForIIS.Write(IISEncoding.GetBytes("\r\n"),0,2);

      Upload._Form.Add(name,ElementValue);
      ElementValue = "";
      ElementCreated = true;

      }


    /// <summary>
    /// Add the part of the form element value up to EndPosition (the value may go on in the next portion)
    /// </summary>
    private void AddFormElementPart(int EndPosition)
      {
      if(EndPosition <= ParsedPos)
        return;
      byte[] TempValue = new byte[EndPosition-ParsedPos];
      Buffer.BlockCopy(buffer,ParsedPos,TempValue,0,EndPosition-ParsedPos);
      ElementValue+= ContentEncoding.GetString(TempValue);
      streamForIIS.Write(buffer,ParsedPos,EndPosition-ParsedPos);
      }

    /// <summary>
    /// Process program when boudnary located on two portions
    /// </summary>
    /// <returns>
    /// TRUE - for the last boundary
    /// FALSE - this isn`t last boundary
    /// </returns>
    private bool ProcessBoundaryInPortions()
      {
      
      //add second portion to memory
      AddBoundaryPortion();
      
      //determine whether the boundary located on two portions
      if(IsBoundaryInPortions(find)==true)
        {
        
        if(clientFilename != null)
          {
          //this for status 
          Upload.Status._CurrentFileUploadedBytes+=find-2-ParsedPos;
		      CreateNewUploadedFile(find-2-ParsedPos);
          }
        else
          {
		      CreateFormElementValue(find-2);
          }
        
		    ParsePosRequest = BoundaryLength - (buffer.Length - find);
        LastBoundary = ParsePosRequest + 1 < portion2.Length && portion2[ParsePosRequest]==45 && portion2[ParsePosRequest + 1]==45;

        //we have just processed portion2 - so overwrite buffer pointer to portion2
        buffer = portion2;

        return true;
        
        }
      else
        {
		    //write block to file
        if(clientFilename != null)
          {
		      //this for status
          Upload.Status._CurrentFileUploadedBytes+=buffer.Length-ParsedPos;
			    Upload._Writer.Add(buffer,ParsedPos,buffer.Length-ParsedPos);
          }
        else
		      AddFormElementPart(buffer.Length);

        //we have just processed portion2 - so overwrite buffer pointer to portion2
        buffer = portion2;

        return false;
        
        }       
      
      }


    /// <summary>
    /// find first byte of boundary
    /// </summary>
    /// <returns></returns>
    private bool FindBoundary()
      {

      //set current position of search in current portion (buffer)
      BeginSearchBoundary = ParsePosRequest;
      prevStep = ParsePosRequest - 1;



      //"find" variable: initially the same value as begin search boundary
      find = BeginSearchBoundary;

      //search until the end of the buffer
      while(BeginSearchBoundary < buffer.Length)
        {

        //if we don`t find the first byte of boundary "-" then
        if(buffer[BeginSearchBoundary] != BeginOfBoundary )
          {
          //we have checked possible number of bytes: the same number of 
          //hyphens in the boundary (minus on one)
          //equal to number of hypens in boundary
          //make fast step!!
          prevStep = BeginSearchBoundary;
          BeginSearchBoundary += CountHyphen;
          //that begin again - until the end of the buffer
          continue;
          }

        //if we are here - that we have find the first byte of boundary

        //make "find" variable - the same as "BeginSearchBoundary" variable
        find = BeginSearchBoundary;
        //movie "find" variable to begin of sequence of hyphens
        while(find != -1)
          {
          if(buffer[find]==45 && find>=prevStep)
            find--;
          else
            break;
          }
        find++;

        //we have found the first byte of boundary ("-")
        //the next operator means that we don`t have enough bytes in the buffer
        //to determine whether the boundary connected loaded bytes
        if(find + BoundaryLength >= buffer.Length)
          {
          //the rest of the buffer isn`t the begin of boundary - search further
          if(!Utils.ArraysEqual(boundary,0,buffer,find,buffer.Length-find))
            {
            prevStep = BeginSearchBoundary;
            BeginSearchBoundary += CountHyphen;
            continue;
            }
          //process start boundary
          if(ProcessBoundaryInPortions())
            return true;
          ParsedPos = ParsePosRequest = 0;
          return FindBoundary();
          }

        //here we have enough bytes in the "buffer" variable to 
        //determine whether the boundary connected loaded bytes
    
        //compare bytes
        if(IsBoundary(find)==true)
          {
          //we have found the begin of boundary
          //set where the last of the first boundary
          if(buffer[find + BoundaryLength]==45 && find + BoundaryLength + 1 < buffer.Length &&
						 buffer[find + BoundaryLength + 1]==45 )
            {
            LastBoundary = true;
						}

          ParsePosRequest = find + BoundaryLength;
          return true;
          }
        else
          {
          //Released bytes aren`t begin of boundary
					prevStep = BeginSearchBoundary;
          BeginSearchBoundary += CountHyphen;
          //that begin again - until the end of the buffer
          continue;
          }
        
        }  

      //it is ne need to search - until the end of the buffer
      //next step - check the last byte of the buffer
      //we can get here if we get the last byte TO THE END of the while cycle
      //in other words if the last byte of the current buffer is "-" 
      //then during cycle it is possible problem: the first byte of boundary
      if(buffer[buffer.Length - 1]==BeginOfBoundary)
        {
        //make "find" variable - "end of current portion"
        find = buffer.Length-1;
        //movie "find" variable to begin of sequence of hyphens
        while(find != -1)
          {
          if(buffer[find]==45 && find>prevStep)
            find--;
          else
            break;
          }
        //increase find variable: because we decreased it on one at the last cycle of previous loop       
        find++;

        bool bEnd =  ProcessBoundaryInPortions();
        if(bEnd == false)
          {
          ParsedPos = ParsePosRequest = 0;
          return FindBoundary();
          }
        else
          return true;
        }

      //check end of buffer now
      if(buffer[buffer.Length - 1]==13 || buffer[buffer.Length - 1]==10)
        { 

        //portion1 - consumed portion
        //portion2 - new portion
        //buffer consumed portion

        //if we are here - it is mean that the last byte in the current buffer is "13" or "10"
        //that is mean that the portion2 -begin with "13 ot 10" - and the portion can be boundary
        //we need to add some memory portion
        byte[] consumed = buffer;
        AddBoundaryPortion();
        //now buffer will indicate to the second portion
        buffer = portion2;

        //determine whether it is a boudnary
        if(IsBoundary(0))
          {
          //we have found the last boundary (we are sure - that we have a file)

          if(buffer[BoundaryLength]==45 && 
					   buffer[BoundaryLength + 1]==45 )
            {
            LastBoundary = true;
 					  }
          
          ParsePosRequest = BoundaryLength;
          
          //step back buffer pointer
          buffer = consumed;
          //write block to file
          if(clientFilename != null)
          {
              Upload.Status._CurrentFileUploadedBytes+=(buffer[buffer.Length - 1]==10? buffer.Length-2 : buffer.Length-1)-ParsedPos;
              CreateNewUploadedFile((buffer[buffer.Length - 1]==10? buffer.Length-2 : buffer.Length-1)-ParsedPos);
          }
          else
	            CreateFormElementValue(buffer[buffer.Length - 1]==10? buffer.Length-2 : buffer.Length-1);
          

          //step forward buffer pointer
          buffer = portion2;

          return true;
          }

        buffer = consumed;
        if(clientFilename != null)
          {
          Upload.Status._CurrentFileUploadedBytes+=buffer.Length-ParsedPos;
		      Upload._Writer.Add(buffer,ParsedPos,buffer.Length-ParsedPos);
          }
        else
		      AddFormElementPart(buffer.Length);

        //step forward buffer pointer
        buffer = portion2;

        ParsedPos = ParsePosRequest = 0;
        return FindBoundary();

        }

      //we need to continue further - it isn`t the end of body..
      return false;

      }
    
    /// <summary>
    /// get text line from the body
    /// </summary>
    /// <returns>result line</returns>
    private byte[] GetLine()
      {
      
      int BeginPos = ParsePosRequest;

      int i = System.Array.IndexOf(buffer,(byte)'\n',ParsePosRequest);

      int k = 0;
      byte[] result = null;
      int TotalLength = 0;

      while(i<0)
        {

        result = Utils.ResizeArray(result,TotalLength + buffer.Length - BeginPos);
        if(buffer.Length - BeginPos != 0)
          Array.Copy(buffer,BeginPos,result,k,buffer.Length - BeginPos);
        TotalLength +=buffer.Length - BeginPos;
        k = TotalLength;

        BeginPos = 0;

        int Status = ReadRequestBody();
        if(Status == 0)  
          {
          return null;
          }

        i = System.Array.IndexOf(buffer,(byte)'\n',BeginPos);

        }

      ParsePosRequest = i+1;
      if(i>0 && buffer[i-1] == 13)
        i--;
      //CR at the end of the previous portion
      else if(i == 0 && TotalLength > 0 && result[TotalLength-1] == 13)
        {
        TotalLength--;
        if(TotalLength == 0)
          result = null;
        }

      result = Utils.ResizeArray(result,TotalLength + i - BeginPos);

      if(i - BeginPos != 0)
        Array.Copy(buffer,BeginPos,result,k,i - BeginPos);

      if(result == null)
        {
        result = new byte[2];
        result = Encoding.ASCII.GetBytes("\r\n");
        }

      return result;

      }

    /// <summary>
    /// parse text line from the body
    /// </summary>
    /// <returns>result line</returns>
    private string ParseLine()
      {

      byte[] Line = GetLine();

      if(Line == null)
        return null;

      streamForIIS.Write(Line,0,Line.Length);
      
      string ret = "";
      byte[] separator = Encoding.ASCII.GetBytes(@"""");

      int SearchStart = 0;

      int j = Array.IndexOf(Line,separator[0],SearchStart);

      while(-1 != j)
        {

        ret +=Encoding.ASCII.GetString(Line,SearchStart,j-SearchStart) + @"""";
        SearchStart = j+1;
        j = Array.IndexOf(Line,separator[0],SearchStart);
        if(-1 == j)
          return null;

        ret += ContentEncoding.GetString(Line,SearchStart,j-SearchStart) + @"""";
        if(j == Line.Length)
          return ret;
        SearchStart = j+1;
        j = Array.IndexOf(Line,separator[0],SearchStart);

        }

      ret+=Encoding.ASCII.GetString(Line,SearchStart,Line.Length-SearchStart);
      
      return ret;
      
      }

    /// <summary>
    /// parse body
    /// </summary>
    private void ParseBody()
      {
      
      //initially false
      BoundaryFounded = false;


      //cycle until find every boundary -- until the last boundary
      while(true)
        {

        //determine whether we have found any boundary
        BoundaryFounded = FindBoundary();
        
        //if the boundary was found - this is mean that we processed block
        if(BoundaryFounded == true)
          {

          if(clientFilename != null)
            {
            
            //set parsed position to begin of the boundary
            //_CurrentFileUploadedBytes is count with -2 -- this is mean that
            //we will create the last portion of the particular file
            int count = ParsePosRequest - ParsedPos - BoundaryLength-2;
            Upload.Status._CurrentFileUploadedBytes+=count;
            //CR (LF) of the boundary line already written at the end of the previous portion
            if(count < 0)
              Upload._Writer.DeleteLast(-count);
            CreateNewUploadedFile(Math.Max(count,0));
            FileUploaded = false;
            }
          else
            {
            if(FileUploaded == true)
              {
              FileUploaded = false;
              }
            else
              {
              //this is form element
              if(ElementCreated == true)
                {
                ElementCreated = false;
                }
              else
                {
                int end = ParsePosRequest - boundary.Length - 2;
                //CR (LF) of the boundary line already added at the end of the previous portion
                if(end < 0 && ElementValue != "")
                  {
                  ElementValue = ElementValue.Substring(0, ElementValue.Length + end);
                  streamForIIS.SetLength(streamForIIS.Length + end);
                  }
                CreateFormElementValue(Math.Max(end,0));
                }

              ElementCreated = false;
              }
            }

          //if the boundary is the last boundary we need to finish
          //loop - we don`t need any other information
          if(LastBoundary == true)
            {
            
            //from iis
            streamForIIS.Write(boundary,0,boundary.Length);
            streamForIIS.Write(IISEncoding.GetBytes("--"),0,2);

            //nothing but the end of the last line may follow
            Upload._UploadComplete = true;
            return;
            
            }
          
          
          //skip the first line (e.g. skip ------------------------89851e07904)
          GetLine();

          //for IIS... write iis data...
          streamForIIS.Write(boundary,0,boundary.Length);
          streamForIIS.Write(IISEncoding.GetBytes("\r\n"),0,2);

          //get and parse lines until the line will be <CR><LF> or the long line
          while(true)
            {

            //get and parse further lines
            strTemp = ParseLine();
            if(strTemp == null)
              { 
              return;
              }



            //if the line doesn`t contain ":" we need to finish parsing
            int KolonPosition = strTemp.IndexOf(':');
            if(KolonPosition < 0)
              {
              break;
              }


            ////for IIS... write iis data...
            streamForIIS.Write(IISEncoding.GetBytes("\r\n"),0,2);

            
            //determine if the Content-Disposition header
            if(strTemp.Substring(0,KolonPosition) == "Content-Disposition")
              {

              //Determine filename and name
              name = Utils.GetHeaderAttribute(strTemp,"name");
              clientFilename = Utils.GetHeaderAttribute(strTemp,"filename");
              clientFilepath = clientFilename;
              clientFilename = Utils.ExtractFileName(clientFilename);

              if(clientFilename != null && clientFilename != "")
                {

                //set current filename
                Upload.Status._CurrentFileName = clientFilename;
                Upload.Status._CurrentFileUploadedBytes = 0;
                
                //check the file size: RequestLength < MaxRequestLength
                if(Upload._Reader.contentLength/1024 > Upload.Environment.MaxRequestLength)
                  {
                  //save all bytes in the temporary rejected file
                  bRejectedFile = true;
                  Upload._Writer.NewTemporaryFile(false);
                  }
                else
                  {

                  //Check the extention
                  bRejectedFile = !IsAllowedExtention(Utils.ExtractFileExtention(clientFilename));

                  Upload._Writer.NewTemporaryFile(bRejectedFile == false);
                  
                  }

                }
              //we need to skip content type of form-data fields
              else if(clientFilename != null)
                {
                //this is form-data field
                ProcessingFile = true;
                //important setting: mean that the content-type wasn`t parsed..
                clientFilename = null;
                }
              else
                ProcessingFile = false;
               

              }

            //determine if the Content-Type header
            else if(strTemp.Substring(0,KolonPosition) == "Content-Type")
              {
              contentType = strTemp.Substring(KolonPosition+2);
              }
          
            }
          
          ParsedPos = ParsePosRequest;
          
          }
        else
          break;
        }

      //we don`t have anymore boundaries - but maybe we don`t save the content
      if(clientFilename != null)
        {
        //set parsed position to the end +1 (because +1 used in for searching cycle)
        Upload.Status._CurrentFileUploadedBytes+=buffer.Length-ParsedPos;
        Upload._Writer.Add(buffer,ParsedPos,buffer.Length-ParsedPos);
        }
      else if(ProcessingFile == false)
        AddFormElementPart(buffer.Length);

      }     
      
      /// <summary>
      /// Set content encoding
      /// </summary>
      private void SetContentEncoding()
        {
        ContentEncoding = Upload._App.Request.ContentEncoding;
        }

      /// <summary>
      /// Set request boundary
      /// </summary>
      private void SetBoundary()
        {
        
        string contentType = Upload._WorkerRequest.GetKnownRequestHeader(HttpWorkerRequest.HeaderContentType);
        
        boundary = System.Text.Encoding.ASCII.GetBytes("--" + 
					Utils.GetHeaderAttribute(contentType,"boundary"));

        }

    /// <summary>
    /// Read request body and parse it
    /// </summary>
    public void Parse()
      {
      
        BeginOfBoundary = 45;
      
      streamForIIS = new MemoryStream();


      SetContentEncoding();
      SetBoundary();

      //set length of boundary
      BoundaryLength = boundary.Length;

      portion1 = new byte[PortionSize];
      portion2 = new byte[PortionSize];

      CountHyphen = GetCountHyphen(boundary);

      //if user will true to enable upload info - create possibility to get upload info
      if(this.Upload.Environment.EnableProgressInfo == true)
        {

        while(Upload._UploadComplete == false)
          {

          //read part of the request body into the buffer
          ReadRequestBody();

          //reset parse position and begin parsed position
          ParsedPos = ParsePosRequest = 0;
          
          //parse body
          ParseBody();
          
          //update upload status
          Upload.UpdateStatus();

          //cheeck for ExecutionTimeout
          if(Upload._Environment.ExecutionTimeout > 0)
            {
            if(System.DateTime.Now.Subtract(Upload.Status.StartTime).TotalSeconds > Upload._Environment.ExecutionTimeout)
              throw new RenveRioException("Execution for current request is timed out", Upload.UploadID);
            }

          //limit uploading
          if(this.Upload.Environment.BandwidthLimitation > 0)
            DoLimit();

          }
        
        }
      else
        {   

        while(Upload._UploadComplete == false)
          {
          
          //read part of the request body into the buffer
          ReadRequestBody();

          //reset parse position and begin parsed position
          ParsedPos = ParsePosRequest = 0;
          
          //parse body
          ParseBody();
          
          //cheeck for ExecutionTimeout
          if(Upload._Environment.ExecutionTimeout > 0)
            {
            if(System.DateTime.Now.Subtract(Upload.Status.StartTime).TotalSeconds > Upload._Environment.ExecutionTimeout)
              throw new RenveRioException("Execution for current request is timed out", Upload.UploadID);
            }

          //limit uploading
          if(this.Upload.Environment.BandwidthLimitation > 0)
            DoLimit();

          }

        }

      TemporaryFile TempFile = Upload._Writer.GetTemporaryFile();
      if(TempFile != null)
        TempFile.CloseStream();
          
      //save request (for IIS)
      buffer = new byte[streamForIIS.Length];
      Buffer.BlockCopy(streamForIIS.GetBuffer(),0,buffer,0,(int)streamForIIS.Length);
      Upload.SaveRequest(buffer);
      streamForIIS.Close();

      return;

      }

    /// <summary>
    /// Limits rate
    /// </summary>
    void DoLimit()
      {
      if(Upload.Status.BytesPerSecondAvg > Upload.Environment.BandwidthLimitation)
        {
        double time = DateTime.Now.Subtract(Upload.Status.StartTime).TotalSeconds;
        double minTime = Upload.Status.BytesPerSecondAvg * time / Upload.Environment.BandwidthLimitation;
        if(minTime - time > 0)
          System.Threading.Thread.Sleep((int)((minTime - time)*1000));
        }
      }

    /// <summary>
    /// Dispose all data
    /// </summary>
    public void Dispose()
      {
      boundary = buffer = null;
      streamForIIS = null;
      ContentEncoding = null;
      IISEncoding = null;
      Upload = null;
      }

    /// <summary>
    /// Stops request parsing
    /// </summary>
    public void StopParsing()
      {
      Upload._UploadComplete = true;
      }

    /// <summary>
    /// Returns true if extention is allowed
    /// </summary>
    internal bool IsAllowedExtention(string Extention)
      {

      //"" allows all extentions
      if(Upload.Environment.AllowedFileExtentions == "")
        return true;
      char[] separator = {','};
      string[] _Extentions = Upload.Environment.AllowedFileExtentions.Split(separator);

      for (int i=0; i<_Extentions.Length; i++)
        {
        _Extentions[i] = _Extentions[i].Replace("+","(.+?)");
        _Extentions[i] = _Extentions[i].Replace("?","(.??)");
        _Extentions[i] = _Extentions[i].Replace("*","(.*?)");
        //the whole extention must match
        if(System.Text.RegularExpressions.Regex.IsMatch(Extention, "^(" + _Extentions[i] + ")$", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
          return true;
        }

      return false;

      }
  
	}

}
