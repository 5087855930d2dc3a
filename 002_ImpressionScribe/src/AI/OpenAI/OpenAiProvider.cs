/*
 * Fits generated PNG images to a requested output size. Process returns its input unchanged unless
 * a fit mode and positive target dimensions are given; it decodes the first frame, then either
 * center-crops it to the target aspect (Cover) or scales it uniformly to fit inside a target-sized
 * canvas. Each path re-encodes to PNG and builds a frozen preview at most 768 pixels wide.
 * PadToAspect works on raw bytes, adding white margins around the image until it reaches an aspect
 * ratio.
 */
using System;
using System.Buffers.Text;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http.Headers;
using System.Text.Json;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using OpenAI;
using OpenAI.Images;
using OpenAI.Responses;

#pragma warning disable OPENAI001

namespace ImpressionScribe.AI.OpenAI
{
	/// <summary>
	/// Holds the encoded PNG together with its decoded preview; null bytes become an empty array,
	/// so PngBytes is never null.
	/// </summary>
	public class GeneratedImageResult
	{
		public GeneratedImageResult(byte[] pngBytes, BitmapImage preview)
		{
			PngBytes = pngBytes ?? new byte[0];
			PreviewImage = preview;
		}

		public byte[] PngBytes { get; }

		public BitmapImage PreviewImage { get; }
	}

	public sealed class GeneratedImageOutputOptions
	{
		public GeneratedImageFitMode FitMode { get; set; }

		public int TargetWidth { get; set; }

		public int TargetHeight { get; set; }

		public bool PreserveSourceLayout { get; set; }
	}

	internal static class GeneratedImageOutputProcessor
	{
		internal static GeneratedImageResult Process(GeneratedImageResult result, GeneratedImageOutputOptions options)
		{
			// Any missing input, fit mode None, or a non-positive target dimension returns the
			// same instance, which may itself be null.
			if (result?.PngBytes == null || result.PngBytes.Length == 0 || options == null || options.FitMode == GeneratedImageFitMode.None || options.TargetWidth <= 0 || options.TargetHeight <= 0)
			{
				return result;
			}

			BitmapFrame source;
			using (var input = new MemoryStream(result.PngBytes, false))
			{
				// OnLoad reads all pixel data before the stream is disposed, so the frame stays
				// usable after the using block.
				source = BitmapDecoder.Create(input, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames[0];
			}
			if (options.FitMode == GeneratedImageFitMode.Cover)
			{
				return CropToAspect(result, source, (double)options.TargetWidth / options.TargetHeight);
			}

			// Uniform scaling so the whole image fits: 1024x1024 into 1600x900 gives scale
			// min(1.5625, 0.879) = 0.879, so width 900, height 900, left 350, top 0; the side
			// margins stay transparent.
			var scale = Math.Min((double)options.TargetWidth / source.PixelWidth, (double)options.TargetHeight / source.PixelHeight);
			var width = source.PixelWidth * scale;
			var height = source.PixelHeight * scale;
			var left = (options.TargetWidth - width) / 2;
			var top = (options.TargetHeight - height) / 2;
			var visual = new DrawingVisual();
			RenderOptions.SetBitmapScalingMode(visual, BitmapScalingMode.HighQuality);
			using (var dc = visual.RenderOpen())
			{
				dc.DrawImage(source, new Rect(left, top, width, height));
			}
			// At 96 DPI one device-independent unit equals one pixel, so the Rect coordinates
			// above are pixel positions.
			var bitmap = new RenderTargetBitmap(options.TargetWidth, options.TargetHeight, 96, 96, System.Windows.Media.PixelFormats.Pbgra32);
			bitmap.Render(visual);
			var encoder = new PngBitmapEncoder();
			encoder.Frames.Add(BitmapFrame.Create(bitmap));
			byte[] pngBytes;
			using (var output = new MemoryStream())
			{
				encoder.Save(output);
				pngBytes = output.ToArray();
			}

			BitmapImage preview;
			using (var stream = new MemoryStream(pngBytes, false))
			{
				preview = new BitmapImage();
				preview.BeginInit();
				preview.CacheOption = BitmapCacheOption.OnLoad;
				// Only the width is capped, so the decoder scales the height to keep the aspect
				// ratio.
				preview.DecodePixelWidth = Math.Min(options.TargetWidth, 768);
				preview.StreamSource = stream;
				preview.EndInit();
				// Freezing lets the preview be used on threads other than the one that created it.
				preview.Freeze();
			}
			return new GeneratedImageResult(pngBytes, preview);
		}

		internal static byte[] PadToAspect(byte[] png, double targetAspect)
		{
			if (png == null || png.Length == 0 || targetAspect <= 0)
			{
				return png;
			}

			BitmapFrame source;
			using (var input = new MemoryStream(png, false))
			{
				source = BitmapDecoder.Create(input, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad).Frames[0];
			}
			var sourceWidth = source.PixelWidth;
			var sourceHeight = source.PixelHeight;
			var canvasWidth = sourceWidth;
			var canvasHeight = sourceHeight;
			// A wider-than-target image gains height, otherwise width: 1000x500 at aspect 1.0
			// gives a 1000x1000 canvas with 250-pixel white bands above and below.
			if ((double)sourceWidth / sourceHeight > targetAspect)
			{
				canvasHeight = (int)Math.Round(sourceWidth / targetAspect);
			}
			else
			{
				canvasWidth = (int)Math.Round(sourceHeight * targetAspect);
			}

			// When rounding leaves the size unchanged, the original array is returned without
			// re-encoding.
			if (canvasWidth == sourceWidth && canvasHeight == sourceHeight)
			{
				return png;
			}

			var visual = new DrawingVisual();
			using (var dc = visual.RenderOpen())
			{
				dc.DrawRectangle(System.Windows.Media.Brushes.White, null, new Rect(0, 0, canvasWidth, canvasHeight));
				dc.DrawImage(source, new Rect((canvasWidth - sourceWidth) / 2.0, (canvasHeight - sourceHeight) / 2.0, sourceWidth, sourceHeight));
			}
			var bitmap = new RenderTargetBitmap(canvasWidth, canvasHeight, 96, 96, System.Windows.Media.PixelFormats.Pbgra32);
			bitmap.Render(visual);
			var encoder = new PngBitmapEncoder();
			encoder.Frames.Add(BitmapFrame.Create(bitmap));
			using (var output = new MemoryStream())
			{
				encoder.Save(output);
				return output.ToArray();
			}
		}

		private static GeneratedImageResult CropToAspect(GeneratedImageResult result, BitmapFrame source, double targetAspect)
		{
			var sourceWidth = source.PixelWidth;
			var sourceHeight = source.PixelHeight;
			var width = sourceWidth;
			var height = sourceHeight;
			// A too-wide image is narrowed, otherwise shortened: 1536x1024 at aspect 1.0 gives
			// width 1024 cropped from x = 256; Math.Max keeps at least one pixel.
			if ((double)sourceWidth / sourceHeight > targetAspect)
			{
				width = Math.Max(1, (int)Math.Round(sourceHeight * targetAspect));
			}
			else
			{
				height = Math.Max(1, (int)Math.Round(sourceWidth / targetAspect));
			}
			if (width == sourceWidth && height == sourceHeight)
			{
				return result;
			}

			// Integer division centers the crop; an odd leftover puts the extra pixel on the right
			// or bottom.
			var cropped = new CroppedBitmap(source, new Int32Rect((sourceWidth - width) / 2, (sourceHeight - height) / 2, width, height));
			var encoder = new PngBitmapEncoder();
			encoder.Frames.Add(BitmapFrame.Create(cropped));
			byte[] pngBytes;
			using (var output = new MemoryStream())
			{
				encoder.Save(output);
				pngBytes = output.ToArray();
			}
			BitmapImage preview;
			using (var stream = new MemoryStream(pngBytes, false))
			{
				preview = new BitmapImage();
				preview.BeginInit();
				preview.CacheOption = BitmapCacheOption.OnLoad;
				preview.DecodePixelWidth = Math.Min(width, 768);
				preview.StreamSource = stream;
				preview.EndInit();
				preview.Freeze();
			}
			return new GeneratedImageResult(pngBytes, preview);
		}
	}
}
