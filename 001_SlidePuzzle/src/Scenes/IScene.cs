/*
 * Defines the scene identifiers and the contract each scene implements: Update gets current and
 * previous mouse and keyboard states, Draw renders, and NextScene requests a switch.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;

namespace SlidePuzzle.Scenes;

public enum SceneEnum
{
    Title,
    StageSelect,
    PuzzlePlay,
    Clear,
    Options,
    Gallery,
    License,
}

public interface IScene
{
    SceneEnum? NextScene { get; }

    void Update(GameTime gameTime, MouseState mouse, MouseState prevMouse, KeyboardState kb, KeyboardState prevKb);
    void Draw(SpriteBatch spriteBatch, GraphicsDevice graphicsDevice);
}
