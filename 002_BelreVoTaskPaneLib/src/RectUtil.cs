/*
 * Static helpers that compare, hash, measure and reshape WinApi RECT values. Every rectangle is
 * passed by ref, so the Expand, Reduce and Adjust methods write their result into an argument:
 * Expand grows the container, while Reduce and Adjust change the subject. Edges are compared
 * inclusively. The Adjust methods choose, edge by edge, between reaching out to the container and
 * clamping inside it, based on the sign of a delta rectangle.
 */
using static BelreVo.Utilities.Atlas.WinApi;

namespace BelreVo.TaskPane.Lib
{
	public static class RectUtil
	{
		public enum AdjustSide
		{
			Left,
			Right,
			Both
		}

		public static int CalcHashValue(ref RECT rect)
		{
			// Example: Top 1, Left 2, Bottom 3, Right 4 gives ((1*31+2)*13+3)*17+4 = 7348; large
			// coordinates can overflow int.
			return (((rect.Top * 31 + rect.Left) * 13 + rect.Bottom) * 17 + rect.Right);
		}

		public static int Compare(ref RECT lhsRect, ref RECT rhsRect)
		{
			// Orders by Top, then Left, Bottom and Right. Only the sign of the result matters,
			// since its magnitude is just the first nonzero edge difference.
			var diff = lhsRect.Top - rhsRect.Top;

			if (diff != 0) { return diff; }

			diff = lhsRect.Left - rhsRect.Left;

			if (diff != 0) { return diff; }

			diff = lhsRect.Bottom - rhsRect.Bottom;

			if (diff != 0) { return diff; }

			diff = lhsRect.Right - rhsRect.Right;

			return diff;
		}

		public static int CalcArea(ref RECT rect)
		{
			return rect.Width * rect.Height;
		}

		public static bool IsInSameHorizontalSpace(ref RECT lhsRect, ref RECT rhsRect)
		{
			return lhsRect.Top == rhsRect.Top && lhsRect.Bottom == rhsRect.Bottom;
		}

		public static bool Contains(ref RECT container, ref RECT containee)
		{
			return container.Left <= containee.Left &&
				   container.Right >= containee.Right &&
				   container.Top <= containee.Top &&
				   container.Bottom >= containee.Bottom;
		}

		public static bool Contains(ref RECT container, int x, int y)
		{
			// Edges count as inside, so a rect 0,0,10,10 contains the point 10,10.
			return container.Left <= x &&
				   container.Right >= x &&
				   container.Top <= y &&
				   container.Bottom >= y;
		}

		public static void ExpandToFit(ref RECT container, ref RECT subject)
		{
			// Each edge moves out to the subject's edge when that lies further out, leaving the
			// container as the bounding box of both.
			container.Top = container.Top > subject.Top ? subject.Top : container.Top;
			container.Bottom = container.Bottom < subject.Bottom ? subject.Bottom : container.Bottom;
			container.Left = container.Left > subject.Left ? subject.Left : container.Left;
			container.Right = container.Right < subject.Right ? subject.Right : container.Right;
		}

		public static void ExpandToFitHeight(ref RECT container, ref RECT subject)
		{
			container.Top = container.Top > subject.Top ? subject.Top : container.Top;
			container.Bottom = container.Bottom < subject.Bottom ? subject.Bottom : container.Bottom;
		}

		public static void ReduceToFit(ref RECT container, ref RECT subject)
		{
			// Clips the subject to the container. If the two do not overlap, the subject ends with
			// Left greater than Right or Top greater than Bottom.
			subject.Top = container.Top > subject.Top ? container.Top : subject.Top;
			subject.Bottom = container.Bottom < subject.Bottom ? container.Bottom : subject.Bottom;
			subject.Left = container.Left > subject.Left ? container.Left : subject.Left;
			subject.Right = container.Right < subject.Right ? container.Right : subject.Right;
		}

		public static void ReduceToFitWidth(ref RECT container, ref RECT subject)
		{
			subject.Left = container.Left > subject.Left ? container.Left : subject.Left;
			subject.Right = container.Right < subject.Right ? container.Right : subject.Right;
		}

		public static void AdjustToFit(ref RECT container, ref RECT subject, ref RECT deltaRect)
		{
			// A negative Top delta takes the smaller Top, letting the edge reach out to the
			// container; otherwise the larger, holding it inside. Example with container Top 0:
			// subject Top 5 and delta -3 gives 0, and subject Top -2 and delta 0 also gives 0.
			// Bottom and Right mirror this with a positive delta.
			if (deltaRect.Top < 0)
			{
				subject.Top = container.Top < subject.Top ? container.Top : subject.Top;
			}
			else
			{
				subject.Top = container.Top > subject.Top ? container.Top : subject.Top;
			}

			if (deltaRect.Bottom > 0)
			{
				subject.Bottom = container.Bottom > subject.Bottom ? container.Bottom : subject.Bottom;
			}
			else
			{
				subject.Bottom = container.Bottom < subject.Bottom ? container.Bottom : subject.Bottom;
			}

			if (deltaRect.Left < 0)
			{
				subject.Left = container.Left < subject.Left ? container.Left : subject.Left;
			}
			else
			{
				subject.Left = container.Left > subject.Left ? container.Left : subject.Left;
			}

			if (deltaRect.Right > 0)
			{
				subject.Right = container.Right > subject.Right ? container.Right : subject.Right;
			}
			else
			{
				subject.Right = container.Right < subject.Right ? container.Right : subject.Right;
			}
		}

		public static void AdjustToFitWidth(ref RECT container, ref RECT subject, ref RECT deltaRect, AdjustSide adjustSide = AdjustSide.Both)
		{
			// The default Both adjusts Left and Right; Left or Right limits the change to that
			// edge and leaves the other as it was.
			if (adjustSide == AdjustSide.Left || adjustSide == AdjustSide.Both)
			{
				if (deltaRect.Left < 0)
				{
					subject.Left = container.Left < subject.Left ? container.Left : subject.Left;
				}
				else
				{
					subject.Left = container.Left > subject.Left ? container.Left : subject.Left;
				}
			}

			if (adjustSide == AdjustSide.Right || adjustSide == AdjustSide.Both)
			{
				if (deltaRect.Right > 0)
				{
					subject.Right = container.Right > subject.Right ? container.Right : subject.Right;
				}
				else
				{
					subject.Right = container.Right < subject.Right ? container.Right : subject.Right;
				}
			}
		}
	}
}
