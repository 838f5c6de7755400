' Hands out the update, feedback, success-state, account-status and logo images through the
' IImageResourceProvider interface. Each getter reads the matching ImageAssets property on every
' call and keeps no copy or cache. Nothing else is stored, so any number of instances behave the
' same.
Namespace ImageResources
Friend Class ResourceImageProvider
    Implements IImageResourceProvider

    ReadOnly Property GetUpdateImage As Image Implements IImageResourceProvider.GetUpdateImage
        Get
            Return ImageAssets.update
        End Get
    End Property

    ReadOnly Property GetFeedbackImage As Image Implements IImageResourceProvider.GetFeedbackImage
        Get
            Return ImageAssets.feedback
        End Get
    End Property

    ReadOnly Property GetStateSuccessImage As Image Implements IImageResourceProvider.GetStateSuccessImage
        Get
            Return ImageAssets.stateSuccess
        End Get
    End Property

    ReadOnly Property GetAccountLimitImage As Image Implements IImageResourceProvider.GetAccountLimitImage
        Get
            Return ImageAssets.account_limit
        End Get
    End Property

    ReadOnly Property GetAccountRightImage As Image Implements IImageResourceProvider.GetAccountRightImage
        Get
            Return ImageAssets.account_right
        End Get
    End Property

    ReadOnly Property GetAccountTrialImage As Image Implements IImageResourceProvider.GetAccountTrialImage
        Get
            Return ImageAssets.account_trial
        End Get
    End Property

    ''' <summary>
    ''' This getter does not implement an interface member, so callers must hold a
    ''' ResourceImageProvider rather than an IImageResourceProvider to reach it.
    ''' </summary>
    ReadOnly Property GetUnlimitedLogoImage As Image
        Get
            Return ImageAssets.unlimited_logo
        End Get
    End Property

End Class
End Namespace
