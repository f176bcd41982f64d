/*
 * Fills text templates with values read by reflection from an object graph, and writes the results
 * as files. GenerateFile decides whether a template yields one file or one file per item of a
 * named list. Evaluate first expands each `<#List>...</#List>` repeat block once per list item,
 * then replaces every `@(path)` placeholder against the root object. Paths are dotted chains
 * resolved segment by segment through GetByName and GetByNameSingle, and a `#lang#` prefix can
 * escape the value for SQL or C#. SaveGen replaces an output folder with a copy of a working
 * folder.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Collections;
using System.Collections.Generic;

using CalmeFen.Interfaces;


using System.Linq;



namespace CalmeFen.Libs
{
public static class TemplateUtils
	{


		/// <summary>
		/// Appending a backslash makes GetDirectoryName return the folder itself, so GetFileName
		/// yields its last segment; on Windows, "C:\gen\out" gives "out".
		/// </summary>
		private static string GetLastFolder(string folder) {	
			return Path.GetFileName(Path.GetDirectoryName(folder + "\\"));
		}

		private static void GenerateFile(string fileName, string outputPath, IInstance o, IContext context) {
			Log.wl(string.Format("Genereting file {0}, outputPath {1}",fileName,outputPath));
			// A bracketed list name in the template path marks a per-item template. For
			// "tpl\[Tables]@(name).sql", group 1 is "Tables", and group 2, "@(name).sql", becomes
			// the output name evaluated against each child. The greedy .+ reaches up to the last
			// "]".
			Regex fileRegEx = new Regex(@"\[(.+)\](.*)");
			Match fileMatch = fileRegEx.Match(fileName);
			Log.wl("\tMultivalued file matches: "+ fileMatch.Success.ToString());
			if (fileMatch.Success) {
				string listName = fileMatch.Groups[1].Value;
				Log.wl("\tGenerating multiples files for: "+listName);
				// The cast throws if the value is not a sequence of IInstance, and a null value
				// skips the template with a warning.
				IEnumerable<IInstance> list = (IEnumerable<IInstance>)GetByName(o,listName,context);
				if (list == null) {
					Log.wl("\t"+ "WARNING: Children "+ listName + " is null.",2);
					return;
				}
				Log.wl("\t"+ listName+".count:" + list.Count().ToString());
				foreach(IInstance child in list) {
					GenerateFile(fileName, child, outputPath, fileMatch.Groups[2].Value, context);
				}
			}
			else {
				Log.wl("\tGenerating single file");
				GenerateFile(fileName, o, outputPath, Path.GetFileName(fileName), context);
			}

		
		}

		private static void GenerateFile(string templateFileName, IInstance instance, string outputPath, string fileName, IContext context) {
			Log.wl(string.Format("[GenerateFile]inputFileName:{0},outputPath:{1},fileName:{2}",templateFileName,outputPath,fileName));
			var text = System.IO.File.ReadAllText(templateFileName);
			text = Evaluate(text, instance, context);
			// The output path is evaluated too, so placeholders in the file name take values from
			// the same instance; WriteAllText overwrites any existing file.
			string outputFile = Evaluate(Path.Combine(outputPath, fileName), instance, context);
			Log.wl("\tNew File: " + outputFile);
			
			System.IO.File.WriteAllText(outputFile, text);
		}

		public static string Evaluate(string input, object o, IContext context)
		{
			// The character just before the closing tag becomes the separator, and one whitespace
			// character after the tag is consumed. So `<#Cols>@(name),</#Cols>` followed by a
			// newline, over items named a and b, gives "a,b". The closing name must repeat the
			// opening one, and the block cannot contain "¬".
			Regex multipleRegEx = new Regex(@"<#([A-Za-z0-9\.]*)\b[^>]*>[\r\n]*([^¬]*?)([^¬]{1})</#\1>\s");
			input = multipleRegEx.Replace(input, m =>
			{
				string listName = m.Groups[1].Value;
				Log.wl("\tEvaluating multivalued:" + m.Groups[1].Value,0,context);

				IEnumerable<object> list;

				try
				{
					list = (IEnumerable<object>)GetByName(o,listName,context);
				}
				catch (Exception e)
				{
					// The wrapped message carries the whole template text, not just the failing
					// block.
					throw new Exception("Error trying to evaluate '" + input + "': " + e.Message, e);
				}

				if (list == null) {
					Log.wl("WARNING: "+ listName + " is null",2);
					return "";
				}
				// The block body goes only through EvaluateSingles, so block tags nested inside it
				// are not expanded.
				return EvaluateMultiple(m.Groups[2].Value, m.Groups[3].Value, list,context);
				
			});
			// Placeholders outside blocks are resolved against the root object after all blocks
			// have been replaced.
			return EvaluateSingles(input, o,context);
		}

		private static string EvaluateMultiple(string input, string separator, IEnumerable<object> list, IContext context)
		{
			List<string> retList = new List<string>();
			foreach (object child in list)
			{
				retList.Add(EvaluateSingles(input, child,context));
			}
			return string.Join(separator, retList);
		}

		private static string EvaluateSingles(string input, object o, IContext context)
		{
			Regex singleRegEx = new Regex(@"@\(([^\)]*)\)");
			// A value resolved to null is given "" as the fallback to YUtils.IsNull before
			// ToString is called.
			return singleRegEx.Replace(input, m => YUtils.IsNull(GetByName(o, m.Groups[1].Value,context),"").ToString());
		}

		private static object GetByName(object o, string m, IContext context) {
			bool exception = false;
			string language = "";

			// A "#lang#" prefix selects escaping, so "#sql#Notes" gives language "sql" and path
			// "Notes". Without a second "#", IndexOf returns -1 and Substring throws.
			if (m.StartsWith("#")) {
				language = m.Substring(1,m.IndexOf("#",1)-1);//Del # hasta el otro #
				m = m.Substring(language.Length + 2);
				exception = true;
			}

			foreach (var mem in m.Split('.'))
			{
				// Once a segment yields null, the remaining segments are only logged and the
				// result stays null.
				if (o == null) {
					Log.wl("Cannot get property "+ mem + " of null (" + m+ ")",2,context);
					continue;
				}
				o = GetByNameSingle(o, mem,context);				
			}

			if (exception) {
				return FormatExpression(o, language);
			}

			return o;			
		}

		private static object FormatExpression(object o, string language) {
			if (language=="cs" || language=="csharp") {
				return FormatExceptionCS(o);
			}
			else if(language=="sql") {
				return FormatExceptionSQL(o);
			}
			return o;
		}

		private static object FormatExceptionCS(object o) {
			// A non-string value makes the cast throw.
			return ((string)o).Replace("'","\"");			
		}

		public static object FormatExceptionSQL(object o) {
			if (o==null)
			return null;

			if (o is bool){
				return YUtils.Bool2Char(o);
			}
			else if (o is string) {
				return ((string)o).Replace("'","''");
			}
			else 
			{
				// Values of other types are serialized to JSON and then escaped as a string.
				return FormatExceptionSQL(JSonUtils.SerializeObject(o));
			}
		}

		private static object GetByNameSingle(object o, string m, IContext context) {
			
			//No se como obtener de esta forma el metodo (aparece como System.Func<string>) entonces busco por nombre
			System.Reflection.MethodInfo method;
			// "ToString" is looked up with an empty parameter list because GetMethod by name alone
			// throws AmbiguousMatchException when the name is overloaded, as ToString is on many
			// types.
			if (m== "ToString") {
				method = o.GetType().GetMethod(m, new Type[] {});
			}
			else{
				method = o.GetType().GetMethod(m);
			}

			// Methods take precedence over properties of the same name. A method with no
			// parameters is called with no arguments, and one whose single parameter type is named
			// IContext receives the context; any other single parameter throws.
			if (method != null) {
				var param = method.GetParameters();
				var oneParam = param.Count()==1;
				object[] args = null;
				if (oneParam) {
					if (method.GetParameters()[0].ParameterType.Name=="IContext") {
						args = new object[]{context};
					}
					else{
						throw new Exception("Don´t know what to do with parameter " + method.GetParameters()[0].Name);
					}
				}

				var result =  method.Invoke(o, args);
				return result;
			}

			System.Reflection.PropertyInfo prop = o.GetType().GetProperty(m);
			if (prop != null) {		
				return prop.GetValue(o);			
			}

			Log.wl("[Gen.GetByNameSingle]Method " + m + " not found for " +  o.GetType().FullName,2, context);
			return null;
		}

		/// <summary>
		/// The destination is deleted recursively before copying, so files absent from GenAux do
		/// not survive.
		/// </summary>
		private static void SaveGen(string GenAux, string GenLast, IContext context) {
			Log.wl("-------------------------------------------------------------",0,context);
			Log.wl("Saving Generated files to "+ GenLast+"...",0,context);

			if (Directory.Exists(GenLast))
				Directory.Delete(GenLast, true);

			CopyFolder(GenAux, GenLast);
		}

		private static void CopyFolder(string SourcePath, string DestinationPath)
		{
			Directory.CreateDirectory(DestinationPath);
			// Destination paths are made by replacing the SourcePath text in each source path, and
			// File.Copy overwrites existing files.
			foreach (string dirPath in Directory.GetDirectories(SourcePath, "*",
				SearchOption.AllDirectories))
				Directory.CreateDirectory(dirPath.Replace(SourcePath, DestinationPath));

			foreach (string newPath in Directory.GetFiles(SourcePath, "*.*",
				SearchOption.AllDirectories))
				File.Copy(newPath, newPath.Replace(SourcePath, DestinationPath), true);
		}


		public static string EvaluateResource(string resourceName, object o, IContext context) {
			// GetCallingAssembly resolves to the assembly of the caller of EvaluateResource, so
			// the resource is read from that assembly.
			return Evaluate( ResourceUtils.GetString(System.Reflection.Assembly.GetCallingAssembly(), resourceName), o, context);
		}
    }
}
