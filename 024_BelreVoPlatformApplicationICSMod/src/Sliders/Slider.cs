using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Sliders
{
	/// <summary>
	/// Gets the model for sliders.
	/// </summary>
	public class Slider
	{
		private readonly string _name;

		/// <summary>
		/// Gets the name.
		/// </summary>
		/// <value>
		/// The name.
		/// </value>
		public string Name
		{
			get
			{
				return _name;
			}
		}

		private double _position;

		/// <summary>
		/// Gets the value of the slider.
		/// </summary>
		/// <value>
		/// The value of the slider.
		/// </value>
		public double Position
		{
			get
			{
				return _position;
			}

			set
			{
				_position = value;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="Slider"/> class.
		/// </summary>
		/// <param name="name">The name of the slider.</param>
		public Slider(string name)
		{
			Contract.Requires(name != null, "null != name");

			_name = name;
			// A new slider starts at NA.Val rather than 0, so an unset position can be told apart
			// from a real one.
			_position = NA.Val;
		}
	}
}
