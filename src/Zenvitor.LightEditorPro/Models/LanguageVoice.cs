/*
 * Bindable model of one text-to-speech voice choice: its language, voice, three display names,
 * free flag and order, plus UI state for selection and popups. Every setter goes through Set, so
 * each change raises PropertyChanged for that property.
 */
using System.Runtime.CompilerServices;
using GalaSoft.MvvmLight;

namespace Zenvitor.LightEditorPro.Models
{
   internal class LanguageVoice:ViewModelBase
    {
       /// <summary>
       /// Backing fields; assign through the properties so that notifications fire.
       /// </summary>
       private string key;
       private bool isMan;
       private string language;
       private string languageRemark;
       private string name;
       private string secondName;
       private string thirdName;
       private string voice;
       private bool isFree;
       /// <summary>
       /// Starts at 999 instead of 0 when nothing assigns Order.
       /// </summary>
       private int order = 999;//声音语言排序
       /// <summary>
       /// These three flags hold view state rather than voice data.
       /// </summary>
       private bool showPopup;
       private bool isSelected;
       private bool isMorePopupOpen;

       public string Key
       {
           get { return key; }
           set { Set(() => Key,ref key,value); }
       }

       public bool IsMan
       {
           get { return isMan; }
           set { Set(() => IsMan,ref isMan,value); }
       }

       public string  Language
       {
           get { return language; }
           set { Set(() => Language,ref language,value); }
       }

       public string LanguageRemark
       {
           get { return languageRemark; }
           set { Set(() => LanguageRemark, ref languageRemark, value); }
       }

       public string Name
       {
           get { return name; }
           set { Set(() => Name,ref name,value); }
       }

       public string SecondName
       {
           get { return secondName; }
           set { Set(() => SecondName,ref secondName,value); }
       }

       public string ThirdName
       {
           get { return thirdName; }
           set { Set(() => ThirdName,ref thirdName,value); }
       }

       public string Voice
       {
           get { return voice; }
           set { Set(() => Voice,ref voice,value); }
       }

       public bool IsFree
       {
           get { return isFree; }
           set { Set(() => IsFree,ref isFree,value); }
       }

       public int Order
       {
           get { return order; }
           set { Set(() => Order, ref order, value); }
       }

       public bool ShowPopup
       {
           get { return showPopup; }
           set { Set(() => ShowPopup,ref showPopup,value); }
       }

       public bool IsSelected
       {
           get { return isSelected; }
           set { Set(() => IsSelected,ref isSelected,value); }
       }

       public bool IsMorePopupOpen
       {
           get { return isMorePopupOpen; }
           set { Set(() => IsMorePopupOpen,ref isMorePopupOpen,value); }
       }

       /// <summary>
       /// Passes the name straight to the base class. Because of CallerMemberName, a call with no
       /// argument made inside a property uses that property's name.
       /// </summary>
       public override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
       {
           base.RaisePropertyChanged(propertyName);
       }
    }
}
