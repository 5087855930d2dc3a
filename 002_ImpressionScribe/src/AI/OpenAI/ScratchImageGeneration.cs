using System;
using System.ComponentModel;
using OpenAI.Images;

namespace ImpressionScribe.AI.OpenAI
{
	/// <summary>
	/// One stage of the scratch image pipeline, with the OpenAI
	/// <see cref="GeneratedImageQuality"/> it uses.
	/// </summary>
	public sealed class GraphicStageOption
	{
		public GraphicStageOption(string key, string displayName, GeneratedImageQuality quality)
		{
			// Null key and name become empty strings, so the Is* checks and ShortName never see
			// null; an empty key falls through to DisplayName and "Drafting".
			Key = key ?? string.Empty;
			DisplayName = displayName ?? string.Empty;
			Quality = quality;
		}

		public string Key { get; }
		public string DisplayName { get; }
		public GeneratedImageQuality Quality { get; }

		/// <summary>
		/// Key matching ignores case, so "Production" and "PRODUCTION" both count as the production
		/// stage.
		/// </summary>
		public bool IsProduction => string.Equals(Key, "production", StringComparison.OrdinalIgnoreCase);
		public bool IsAltText => string.Equals(Key, "alttext", StringComparison.OrdinalIgnoreCase);

		/// <summary>
		/// Short label shown in dialogs.  Known keys get a fixed name;
		/// any other key falls back to the display name.
		/// </summary>
		public string ShortName
		{
			get
			{
				if (IsAltText) return "Alt text";
				if (string.Equals(Key, "draft", StringComparison.OrdinalIgnoreCase)) return "Draft";
				if (string.Equals(Key, "refine", StringComparison.OrdinalIgnoreCase)) return "Refine";
				if (IsProduction) return "Production";
				return DisplayName;
			}
		}

		public string ProgressVerb
		{
			get
			{
				if (string.Equals(Key, "refine", StringComparison.OrdinalIgnoreCase)) return "Refining";
				if (IsProduction) return "Producing";
				if (IsAltText) return "Describing";
				// Any key not listed here, including "draft" and unknown keys, reads as
				// "Drafting".
				return "Drafting";
			}
		}

		public override string ToString() => DisplayName;
	}

	/// <summary>
	/// One image-model option in the model dropdown, with its estimated
	/// costs (or <see langword="null"/> where unknown) and status flags.
	/// <see cref="IsRecommended"/> raises <see cref="PropertyChanged"/> so
	/// the dropdown's display updates when it changes.
	/// </summary>
	public sealed class ScratchImageModelOption : INotifyPropertyChanged
	{
		private bool _isRecommended;

		public string ModelId { get; set; }

		// Low per-image USD cost for each output size.  Null = no known
		// rate for that size.
		public decimal? EstimatedLowSquareCost { get; set; }
		public decimal? EstimatedLowPortraitCost { get; set; }
		public decimal? EstimatedLowLandscapeCost { get; set; }

		/// <summary>
		/// True when the model is flagged deprecated.  Shown in the
		/// dropdown's display name; the model stays selectable.
		/// Defaults to false.
		/// </summary>
		public bool Deprecated { get; set; }

		/// <summary>
		/// True when the model is listed as a current model.
		/// </summary>
		public bool IsCurrent { get; set; }

		/// <summary>Picks the cost figure that matches the size about to be generated.</summary>
		public decimal? GetEstimatedLowCost(GeneratedImageSize size)
		{
			// Only the two exact portrait and landscape sizes get their own rate; every other
			// size, including any non-square one not matched here, is priced as square. The caller
			// gets null when that size has no known rate.
			if (size == GeneratedImageSize.W1024xH1536) return EstimatedLowPortraitCost;
			if (size == GeneratedImageSize.W1536xH1024) return EstimatedLowLandscapeCost;
			return EstimatedLowSquareCost;
		}

		/// <summary>
		/// True when the model is the recommended image model.
		/// </summary>
		public bool IsRecommended
		{
			get => _isRecommended;
			set
			{
				// The event fires on every set, even when the value is unchanged, so a repeated
				// assignment still refreshes the dropdown label.
				_isRecommended = value;
				// DisplayName changes with this flag.
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(DisplayName)));
			}
		}

		/// <summary>
		/// No change event is raised for Deprecated or ModelId, so setting them after binding
		/// leaves the shown label stale.
		/// </summary>
		public string DisplayName
		{
			get
			{
				// Order is fixed: a recommended, deprecated model reads "<id> — Recommended —
				// Deprecated". A null ModelId yields only the suffixes.
				string s = IsRecommended ? " — Recommended" : string.Empty;
				if (Deprecated) s += " — Deprecated";
				return ModelId + s;
			}
		}

		public event PropertyChangedEventHandler PropertyChanged;
		public override string ToString() => DisplayName;
	}

	/// <summary>
	/// One row of the pricing data behind the image-model dropdown.
	/// </summary>
	internal sealed class ScratchImageModelCatalogEntry
	{
		/// <summary>
		/// Costs are passed through as given; null keeps the "no known rate" meaning on the option
		/// built from this row.
		/// </summary>
		public ScratchImageModelCatalogEntry(string modelId, decimal? estimatedLowSquareCost, decimal? estimatedLowPortraitCost, decimal? estimatedLowLandscapeCost, bool deprecated, bool isCurrent)
		{
			ModelId = modelId;
			EstimatedLowSquareCost = estimatedLowSquareCost;
			EstimatedLowPortraitCost = estimatedLowPortraitCost;
			EstimatedLowLandscapeCost = estimatedLowLandscapeCost;
			Deprecated = deprecated;
			IsCurrent = isCurrent;
		}

		public string ModelId { get; }
		public decimal? EstimatedLowSquareCost { get; }
		public decimal? EstimatedLowPortraitCost { get; }
		public decimal? EstimatedLowLandscapeCost { get; }
		public bool Deprecated { get; }
		public bool IsCurrent { get; }
	}
}
