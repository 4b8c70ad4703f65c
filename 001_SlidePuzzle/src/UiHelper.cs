/*
 * Static drawing helpers that build buttons, borders, panels and outlined text from GameContext's
 * one-pixel texture and font scale.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;

namespace SlidePuzzle;

public static class UiHelper
{
    /// <summary>
    /// Shrinks the label to fit with an 8 px margin on each side: text 200 px wide in a 150 px
    /// button gets fitScale 134/200 = 0.67, so the final scale is 0.5 × 0.67 ≈ 0.335. The text is
    /// measured again at that scale to center it.
    /// </summary>
    public static void DrawButton(SpriteBatch sb, GameContext ctx, Rectangle r, string label, bool hovered)
    {
        sb.Draw(ctx.Pixel, r, hovered ? new Color(70, 130, 180) : new Color(50, 100, 150));
        DrawBorder(sb, ctx.Pixel, r, Color.White);
        var textSize = ctx.MeasureString(label);
        float fitScale = textSize.X > r.Width - 16 ? (r.Width - 16) / textSize.X : 1f;
        float scale = GameContext.FontScale * fitScale;
        var measured = ctx.Font.MeasureString(label) * scale;
        ctx.DrawString(sb, label,
            new Vector2(r.X + (r.Width - measured.X) / 2, r.Y + (r.Height - measured.Y) / 2),
            Color.White, scale);
    }

    /// <summary>
    /// Draws four 2 px strips inside r, so the border never extends past the rectangle.
    /// </summary>
    public static void DrawBorder(SpriteBatch sb, Texture2D pixel, Rectangle r, Color color)
    {
        sb.Draw(pixel, new Rectangle(r.X, r.Y, r.Width, 2), color);
        sb.Draw(pixel, new Rectangle(r.X, r.Bottom - 2, r.Width, 2), color);
        sb.Draw(pixel, new Rectangle(r.X, r.Y, 2, r.Height), color);
        sb.Draw(pixel, new Rectangle(r.Right - 2, r.Y, 2, r.Height), color);
    }

    public static void DrawHudPanel(SpriteBatch sb, Texture2D pixel, Rectangle bounds, Color fill)
    {
        sb.Draw(pixel, bounds, fill);
        DrawBorder(sb, pixel, bounds, new Color(200, 200, 200, 180));
    }

    /// <summary>
    /// Draws the text four times, each offset one pixel diagonally in the outline color, then once
    /// on top in the fill color.
    /// </summary>
    public static void DrawStringOutlined(SpriteBatch sb, GameContext ctx, string text, Vector2 pos, Color fill, Color outline)
    {
        ctx.DrawString(sb, text, pos + new Vector2(-1, -1), outline);
        ctx.DrawString(sb, text, pos + new Vector2(1, -1), outline);
        ctx.DrawString(sb, text, pos + new Vector2(-1, 1), outline);
        ctx.DrawString(sb, text, pos + new Vector2(1, 1), outline);
        ctx.DrawString(sb, text, pos, fill);
    }
}
