/*
 * Shared constants for the editor: the lesson file name, file-dialog filter strings, a media
 * background colour, the system and SCORM template folders and a default key pattern. Every member
 * is static; all are read-only except PROJECT_FOLDER, which can be assigned at run time, and
 * ExportToFile uses it as a fallback starting folder.
 */
using System;
using System.Drawing;
using System.IO;

namespace ImpressionScribe
{
	class SystemDefaults
	{
		// filenames
		public static readonly string LESSON_FILENAME = "lesson.xml";
		
		/// <summary>
		/// Filters use the file-dialog format of description and pattern pairs separated by "|",
		/// with ";" between patterns inside one entry.
		/// </summary>
		public static readonly string HTML_FILTER = "html files (*.html,*.htm)|*.html;*.htm|all files|*.*";
		public static readonly string GRAPHIC_FILTER = "graphic files (*.gif,*.png,*.jpg,*.jpeg)|*.gif;*.png;*.jpg*;*.jpeg|" +
														"gif files (*.gif)|*.gif|png files (*.png)|*.png|jpeg files (*.jpg, *.jpeg)|*.jpg;*.jpeg|all files|*.*";
		/// <summary>
		/// Each format is listed as its own filter pair, followed by a single all files entry.
		/// </summary>
		public static readonly string VIDEO_FILTER = "mp4 files (*.mp4)|*.mp4|WebM files (*.webm)|*.webm|all files|*.*";
		public static readonly string AUDIO_FILTER = "mp3 files (*.mp3)|*.mp3|ogg files (*.ogg)|*.ogg|all files|*.*";
		public static readonly string ASSET_FILTER = "pdf files|*.pdf|xml files (*.xml)|*.xml|vtt files(*.vtt)|*.vtt|json files (*.json)|*.json|oam files (*.oam)|*.oam|all files|*.*";

		public static readonly string IMPORT_RIGHTS = "users";


		public static readonly Color MEDIA_BACKGROUND_COLOR = System.Drawing.Color.Black;

		// paths
		public static readonly string SYSTEM_TEMPLATE_FOLDER = System.AppDomain.CurrentDomain.BaseDirectory + @"templates";
		public static readonly string SCORM_TEMPLATES_FOLDER = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Sybemex", "Impression", "Scribe", "SCORM Templates");

		public static readonly string DEFAULT_AUTOGEN_KEY = @"SB%AUTONUMBER_5%";

		/// <summary>
		/// Empty until assigned; while it stays empty, ExportToFile skips it.
		/// </summary>
		public static string PROJECT_FOLDER = "";
	}
}
