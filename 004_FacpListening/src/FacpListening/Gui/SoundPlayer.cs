/*
 * Plays a configured sound given as a string: either the path of an existing file, or one of five
 * names of the form SystemSounds.X, each of which maps to the system sound of that name.
 * IsPlayable makes the same two checks without playing anything, so a caller can enable a play
 * control only for strings that Play acts on.
 */
using System;
using System.IO;

namespace FacpListening.Gui
{
   public class SoundPlayer : System.Media.SoundPlayer
   {
      private const string SYSTEM_SOUND_PREFIX = "SystemSounds.";

      /// <summary>
      /// An existing file path takes priority over a system sound name, and a string that is
      /// neither plays nothing.
      /// </summary>
      public static void Play(string sound)
      {
         // If it is a full path..
         if (File.Exists(sound))
         {
            using (System.Media.SoundPlayer play = new System.Media.SoundPlayer(sound))
               play.Play();
            return;
         }

         if (sound.StartsWith(SYSTEM_SOUND_PREFIX))
         {
            switch (sound)
            {
               case "SystemSounds.Asterisk":
                  System.Media.SystemSounds.Asterisk.Play();
                  break;
               case "SystemSounds.Beep":
                  System.Media.SystemSounds.Beep.Play();
                  break;
               case "SystemSounds.Exclamation":
                  System.Media.SystemSounds.Exclamation.Play();
                  break;
               case "SystemSounds.Hand":
                  System.Media.SystemSounds.Hand.Play();
                  break;
               case "SystemSounds.Question":
                  System.Media.SystemSounds.Question.Play();
                  break;
            }
         }
      }

      /// <summary>
      /// Null or empty input gives false. An existing file counts only when its extension is
      /// exactly .wav, so a file ending .WAV or .mp3 is rejected. Any other string is accepted only
      /// if it is one of the five names that Play handles.
      /// </summary>
      public static bool IsPlayable(string sound)
      {
         if (string.IsNullOrEmpty(sound))
            return false;

         // If it is a full path..
         if (File.Exists(sound))
         {
            FileInfo fi = new FileInfo(sound);

            return fi.Extension == ".wav";
         }

         if (sound.StartsWith(SYSTEM_SOUND_PREFIX))
         {
            switch (sound)
            {
               case "SystemSounds.Asterisk":
                  return true;
               case "SystemSounds.Beep":
                  return true;
               case "SystemSounds.Exclamation":
                  return true;
               case "SystemSounds.Hand":
                  return true;
               case "SystemSounds.Question":
                  return true;
            }
         }

         return false;
      }
   }
}
