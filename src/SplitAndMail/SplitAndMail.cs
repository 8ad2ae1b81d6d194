/*
 * Splits a file into numbered pieces and writes a batch file and a JScript file that rejoin the
 * pieces and restore the original name. SandM parses the prefix command, queues SplitFile on the
 * thread pool and polls a volatile flag until it finishes, then lists the produced files.
 * SplitFile reads no arguments, only the filename and sizeOfPiece fields, so SandM must set them
 * before queuing. FSplitter runs one thread per piece, and each FPiece copies its byte range into
 * its own file. Settings round-trip through an XML .config file beside the module via
 * SplitAndMailConfig.
 */
using System;
using System.IO;
using System.Threading;
using System.Text;
using System.Text.RegularExpressions;
using System.Collections;
using System.Xml;
using System.Xml.Serialization;
using SHPCE.Net;
using Far.Net;

namespace Far.Net.GalsaVio
{
/////////////////////////////////////////////////////////////////////////////////////

	[System.Serializable]
	[System.Xml.Serialization.XmlRoot("cfg")]
	public class SplitAndMailConfig
	{
		 /// <summary>
		 /// Kept as text and parsed by GetSize on restore, so a K or M suffix is accepted here,
		 /// while SaveSetup writes a plain byte count.
		 /// </summary>
		 [System.Xml.Serialization.XmlAttribute] public string  DefaultSizeOfPiece;
		 [System.Xml.Serialization.XmlAttribute] public string  Prefix;
		 [System.Xml.Serialization.XmlElement]   public string  NameInMenu;
		 [System.Xml.Serialization.XmlAttribute] public bool    ShowInMenu;
		 [System.Xml.Serialization.XmlAttribute] public string  CurrentFileSymbol;

	}

///
public	class		SplitAndMail: FarNetPlugin
{
    SHPCE.Net.HandlerWithOneArg prefHandler;
    string[] flist=null;
    public  SplitAndMail() 
    { 
       // Bound to SandM and registered under smPrefix in RegisterPrefixes.
       prefHandler = new SHPCE.Net.HandlerWithOneArg(this.SandM);
       sName = PlugName; 
       sPrefix = smPrefix;
       bForPanel=true;
    }

    /// <summary>
    /// Volatile so the polling loop in SandM sees the write made on the pool thread in SplitFile's
    /// finally block.
    /// </summary>
    private volatile bool splitted;
    private Exception splitError;
    /// <summary>
    /// Per-command piece size; SizeOfPiece below is the configured default.
    /// </summary>
    private long sizeOfPiece;
    private void SandM(string cmd)
    {
      string s = cmd.Trim();

      if ( s.Length <= 0 )
       {
        SayUsage();
	 return ;
       }
            // Tokens are file, size, recipient, sender; the input is already trimmed, so param[0]
            // is never empty.
            string[] param = Regex.Split(s,"\\s+");
	     // The symbol (default ".") stands for the file under the panel cursor.
	     if( param[0].Trim() == CurrentFileSymbol )
	     {
		param[0]=oFar.Panel.Current.Name;
		filename=GetLongName(oFar.Panel.Current);
	     }
	     else filename=param[0].Trim();

	     if (!File.Exists(filename)) filename="";
	     if ( filename == "" )
	      {
		oFar.Msg("\""+param[0]+"\" isn't file or not found","Splitter.Net");
		return ;
	      }
	     // For example "report.zip 100K" gives 102400 bytes; a missing size falls back to the
	     // default.
	     sizeOfPiece = param.Length>1 ? GetSize(param[1]) : SizeOfPiece;
	     adrTo = param.Length>2 ? param[2].Trim() : AdrTo;
	     adrFrom = param.Length>3 ? param[3].Trim() : AdrFrom;
	     
	    long fSize = new FileInfo(filename).Length;
            // Example: 250000 bytes at 102400 gives 2, then 204800 < 250000 raises it to 3. With
            // size 0 the count becomes 0 (or stays -1 for an empty file), which SplitFile turns
            // into returning the file itself.
            long piecesCount = sizeOfPiece>0 ? fSize/sizeOfPiece : -1;

            if (piecesCount*sizeOfPiece < fSize) piecesCount++;

            // More than 999 is refused because piece extensions have three digits.
            if ((piecesCount==1)||(piecesCount>999))
	     {
	      // With a recipient given and only one piece, it clears sizeOfPiece and returns without a
	      // message.
	      if (adrTo!="" && piecesCount==1)
               {
                 sizeOfPiece=0;
                 return ;
	       }
	      else
               {
		 oFar.Msg(piecesCount==1 ? "File size too small" : "Size of piece too small", "Nothing To Do");
		 return ;
               }
	     }


	    // Reset the shared results before queuing; SplitFile fills flist or splitError and then
	    // sets splitted.
	    splitted=false;
	    flist=null;
	    splitError=null;
	    // Blocks the caller, checking the flag every 100 ms until SplitFile's finally runs.
	    ThreadPool.QueueUserWorkItem(new WaitCallback(this.SplitFile),null);
	    while(! splitted )  Thread.Sleep(100);
	    if (splitError!=null) oFar.Msg(splitError.Message, "Splitter.Net");
	    // flist stays null when SplitFile returned early or threw.
	    if ((flist!=null))
	     {
		   // One body line per produced file.
		   SHPCE.Net.IMessage message = oFar.CreateMessage();
		   for (int i=0; i<flist.Length; i++)
                         message.Body.Add(flist[i]);
                           message.Buttons.Add("Ob");
                           message.Header = "Your files:";
                   message.Show();
		
		}
    }
    
    private void SplitFile(object param)
    {
      // Any exception is stored for SandM to show, and finally sets the flag so the wait loop ends
      // even on failure.
      try
      {
	    long fSize = new FileInfo(filename).Length;
            // This repeats SandM's piece count, since SplitFile gets no arguments and works from the
            // filename and sizeOfPiece fields set before it was queued.
            long piecesCount = sizeOfPiece>0 ? fSize/sizeOfPiece : -1;
            if (piecesCount*sizeOfPiece < fSize) piecesCount++;

            // Returning here leaves flist null, so SandM shows no list.
            if ((piecesCount==1)||(piecesCount>999))
	     {
	      return ;
	     }

 	    // A count of zero or less arises only from a size of 0, meaning no split.
 	    if (piecesCount>0)
 		flist=(new FSplitter(filename, sizeOfPiece, piecesCount)).Execute();
	    else
 		flist=new String[]{filename};
      }
      catch (Exception e) { splitError=e; }
      finally { splitted=true; }
    }

    private long GetSize(string strSize)
    {
	     // Digits, then an optional single non-digit multiplier character; the rest is ignored.
	     // "64k" becomes 65536, "2 M" becomes 2097152, and any other suffix leaves the number
	     // unscaled.
	     Regex szRE= new Regex(@"^\s*(?'value'\d+)\s*(?'mult'\D?).*$",RegexOptions.IgnoreCase);
             // Text with no leading digits yields the configured default.
             if (!szRE.IsMatch(strSize)) return SizeOfPiece;
	     long fSize = System.Convert.ToInt64(szRE.Match(strSize.ToUpper()).Result("${value}"));
	     string mult=szRE.Match(strSize.ToUpper()).Result("${mult}");
            switch(mult)
             {
              // Both Cyrillic and Latin letters are accepted, since the input is uppercased first.
              case "К": case "K":
                           fSize*=1024;
                           break;
              case "М": case "M":
                           fSize*=1024*1024;
                           break;
             }
	     return fSize;
	  
    }

    public override void RegisterPrefixes()   { oFar.RegisterPrefix(smPrefix, prefHandler); }

    // Выполняется при разрегистрации утилиты.
    public override void UnRegisterPrefixes() { oFar.UnregisterPrefix(prefHandler); }

    /// <summary>
    /// Opening a panel item runs the command on the current file with the default size.
    /// </summary>
    public override void OnOpenItem(object anItem, int From)
     {
       SandM(CurrentFileSymbol);
     }

    #region

    /// <summary>
    /// With no config file, the current defaults are written out; otherwise the values are read in
    /// order, and any failure is swallowed, leaving earlier assignments in place.
    /// </summary>
    public override void RestoreSetup()
     {
       string CfgFile=CfgName(GetType());
       if (!File.Exists(CfgFile))
          SaveSetup();
       else
 	  {
	    SplitAndMailConfig config = new SplitAndMailConfig();
	    Type t=config.GetType();
	    XmlSerializer ser = new XmlSerializer(t);
            XmlTextReader reader = new XmlTextReader(CfgFile);
            try
             {
                config = (SplitAndMailConfig)ser.Deserialize(reader);
      		// Chained assignments keep the inherited fields and the local copies in step.
      		sName=PlugName=config.NameInMenu;
		ShowInMenu = bForPluginsMenu = config.ShowInMenu;
		smPrefix=sPrefix=config.Prefix;
  		SizeOfPiece=GetSize(config.DefaultSizeOfPiece);
		CurrentFileSymbol=config.CurrentFileSymbol;
             }
            catch{}
            reader.Close();
 	  }
     }

    public void SaveSetup()
     {
       string CfgFile=CfgName(GetType());
       SplitAndMailConfig data=new SplitAndMailConfig();
       data.NameInMenu = PlugName;
       data.ShowInMenu = ShowInMenu;
       data.Prefix=sPrefix;
       data.DefaultSizeOfPiece=SizeOfPiece.ToString();
       data.CurrentFileSymbol=CurrentFileSymbol;

        XmlSerializer writer;
	Type t=data.GetType();
	writer = new XmlSerializer(t);

        // UTF-16 and indented; RestoreSetup reads it back through XmlTextReader.
        XmlTextWriter tw = new XmlTextWriter(CfgFile,Encoding.Unicode);
        tw.Formatting=Formatting.Indented;
        writer.Serialize(tw, data);
        tw.Close();
     }

    private string CfgName(Type type)
     {
       // The module file name in LoadedFromDirectory with its extension swapped, e.g.
       // SplitAndMail.dll becomes SplitAndMail.config.
       string Path=System.IO.Path.Combine(LoadedFromDirectory,type.Module.Name);
       return Path.Replace((new FileInfo(Path)).Extension, ".config");
     }
    #endregion
    string[] SmtpServers = {"smtp.mail.ru"};

    private string CurrentFileSymbol=".";
    private string filename="";

    private string PlugName="Split File";
    private bool ShowInMenu=false;
    private string smPrefix="sm";
    /// <summary>
    /// 57 KiB.
    /// </summary>
    private long SizeOfPiece = 58368;
    private string AdrTo="";
    private   string   adrTo="";
    private string AdrFrom="sender@mail.example";
    private   string   adrFrom="";

    protected void SayUsage() 
    {
     oFar.Msg( smPrefix+":FileToSplit | \""+CurrentFileSymbol+"\"  [SizeOfPiece]", "Splitter.Net usage");
    }
}//SplitAndMail

/////////////////////////////////////////////////////////////////////////////////////
public class FSplitter
{
 /// <summary>
 /// Copies one byte range into one piece file, reporting through result and err instead of throwing
 /// on its worker thread.
 /// </summary>
 public class FPiece
 {
  public bool result=true;
  public Exception err=null;

  private string   filename;
  private long   numberInName;

  private long    startByte;
  private long    bytesCount;
  /// <summary>
  /// Copy chunk of 1 MiB.
  /// </summary>
  private int  PORTION = 1048576; // 1024*1024

  private string pieceName="";
  public string PieceName { get { return pieceName; } }
    
  public FPiece(string FileName, long NumberInName, long StartByte, long BytesCount)
   {
    filename=FileName;
    numberInName=NumberInName;
    startByte = StartByte;
    bytesCount = BytesCount;
    pieceName = NameOfPiece(numberInName);
   }
  public void Execute( )
    {
      // FileShare.Read lets all piece threads open the source at once.
      BinaryReader br = new BinaryReader(new FileStream(filename,FileMode.Open,FileAccess.Read,FileShare.Read));
      BinaryWriter bw = null;
      try
      {
      br.BaseStream.Seek(startByte,SeekOrigin.Begin);
      // CreateNew throws if the name is already taken; the error is kept in err.
      bw = new BinaryWriter(new FileStream(pieceName,FileMode.CreateNew));
      // Example: 2.5 MiB copies two full portions here and the remaining 524288 bytes below. For
      // the last piece, ReadBytes returns only the bytes left before end of file.
      for (long i=bytesCount / PORTION; i>0; i--,bytesCount-=PORTION) { bw.Write(br.ReadBytes(PORTION)); bw.Flush(); }
      // The remainder is under PORTION, so it fits an int.
      for (; bytesCount>0; bytesCount=0) bw.Write(br.ReadBytes(System.Convert.ToInt32(bytesCount)));
      bw.Flush();
      }
      catch (Exception e) { result=false; err=e; }
      finally
      {
      if (bw!=null) bw.Close();
      br.Close();
      }
    }

  /// <summary>
  /// Relative name, so pieces land in the current directory: "_part_.001", then "_part_01.001" up
  /// to "_part_99.001" if taken. If all are taken, the last tried name is returned.
  /// </summary>
  protected string NameOfPiece(long  IdNum)
   {
    string baseName="_part_";
    string numberExt="."+String.Format("{0:000}",IdNum);
    string NameOfPart = Path.ChangeExtension(baseName, numberExt);
    if (!File.Exists(NameOfPart)) return NameOfPart;

    for (int i=1; i<100; i++)
     {
      NameOfPart = Path.ChangeExtension(baseName+String.Format("{0:00}",i), numberExt);
      if (!File.Exists(NameOfPart)) break;
     }
    return NameOfPart;

   }
 }

 string filename;
 long   fileSize;
 long   sizeOfPiece;
 long piecesCount;
 public FSplitter(string Filename, long SizeOfPiece, long PiecesCount)
  {
    filename= Filename;
    sizeOfPiece = SizeOfPiece;
    piecesCount = PiecesCount;
    fileSize = new FileInfo(filename).Length;
  }
 /// <summary>
 /// Starts one thread per piece, joins all of them, and rethrows the first failed piece's error in
 /// piece order. It then writes the rejoin scripts and returns the piece names followed by the two
 /// script names.
 /// </summary>
 public string[]  Execute()
  {
    Thread[]  threadArray=new Thread[piecesCount];
    FPiece [] ArrayOfPieces = new FPiece[piecesCount];
    ArrayList arrOfParts=new ArrayList();
    for (long i=0; i<piecesCount; i++)
     {
      // Pieces are numbered from 1, and piece i starts at i*sizeOfPiece.
      ArrayOfPieces[i] = new FPiece(filename, i+1, i*sizeOfPiece,sizeOfPiece);
      threadArray[i] = new Thread(new ThreadStart(ArrayOfPieces[i].Execute));
      threadArray[i].Start();
     }
    for (long i=0; i<piecesCount; i++)
       threadArray[i].Join();
    foreach (FPiece piece in ArrayOfPieces) if (!piece.result) throw piece.err;
//start batch procedure
string mergeBat="_merge_.bat";
string FileNameFix="_ren_.js";
TextWriter tw=new StreamWriter(mergeBat,false,ASCIIEncoding.ASCII);
    tw.WriteLine("@echo off");
    arrOfParts.Add(ArrayOfPieces[0].PieceName);
    // copy /b concatenates in binary mode in piece order into _whole_.
    tw.WriteLine("copy /b "+ArrayOfPieces[0].PieceName+" _whole_");
    for (long i=1; i<piecesCount; i++) {tw.WriteLine("copy /b _whole_ + "+ArrayOfPieces[i].PieceName+" _whole_"); arrOfParts.Add(ArrayOfPieces[i].PieceName); }
    
    tw.WriteLine("echo === File Size test ( "+fileSize.ToString()+" ) ===");
    // The size check searches the dir listing for the exact byte count; find sets errorlevel 1
    // when it is not found.
    tw.WriteLine("if _%OS%==_ goto nonNT");
    tw.WriteLine("if not _%OS%_==_Windows_NT_ goto nonNT");
    tw.WriteLine(":theNT");
    string fileSi=fileSize.ToString();
    // On NT, dir /-c prints the size without group separators.
    tw.WriteLine(@"dir /-c _whole_|find /i /c "" "+fileSi+@" "">nul");
    tw.WriteLine("if errorlevel 1 goto fstnp");
    tw.WriteLine("goto fstp");
    tw.WriteLine(":nonNT");
    // Other systems print separators as spaces, e.g. 1234567 gives "1,234,567", then "1 234 567"
    // when the separator is a comma.
    fileSi=fileSize.ToString("#,###").Replace(System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator," ");
    tw.WriteLine(@"dir _whole_|find /i /c "" "+fileSi+@" "">nul");
    tw.WriteLine("if errorlevel 1 goto fstnp");
    tw.WriteLine(":fstp");
    tw.WriteLine("echo === Passed !!!  ===");
    // Only after a passed size check is the rename script run.
    tw.WriteLine(@"cscript //Nologo """+FileNameFix+@"""");

    tw.WriteLine("goto End");
    tw.WriteLine(":fstnp");
    tw.WriteLine("echo === Failed !!!  ===");
  tw.WriteLine(":End");
  tw.Flush(); 
  tw.Close();


// UTF-16 so non-ASCII paths survive, unlike the ASCII batch file.
TextWriter tw1=new StreamWriter(FileNameFix,false,UnicodeEncoding.Unicode);
tw1.WriteLine(@"var Fso = new ActiveXObject(""Scripting.FileSystemObject"")");
// Backslashes and quotes are escaped for a JScript string literal, and _whole_ is moved to the
// source path as given.
tw1.WriteLine(@"Fso.MoveFile(""_whole_"",""" + filename.Replace("\\", "\\\\").Replace("\"", "\\\"") +@""")");
tw1.Flush();
tw1.Close();

arrOfParts.Add(mergeBat);
arrOfParts.Add(FileNameFix);
//end batch procedure
    return (string []) arrOfParts.ToArray(typeof(string));
  }

}

////////////////////////////////////////////////


}//Far.Net.GalsaVio
