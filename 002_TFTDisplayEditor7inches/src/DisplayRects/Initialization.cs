namespace TFTDisplayEditor_7_inches.DisplayRects
{
    /// <summary>
    /// Keys of the animation settings, named after the entries the animated rects write.
    /// </summary>
    public static class Initialization
    {
        public const string m_KEY_ANIM_FRAMES_TYPE = "AnimationType";
        public const string m_KEY_ANIM_FRAMES_SPEED = "AnimationVel";
        public const string m_KEY_ANIM_FRAMES_DIR = "AnimationDir";
    }
}
