Create Table ScaleSales (SSScaleNo Char(3), SSReceipt Char(20), SSRowNo Char(4), SSDate DateTime,
    SSWeight Numeric(10, 3), SSAmount Numeric(12, 2), SSPLU Char(20), SSTranCode Char(10), SSDocRef Char(20), SSStamp DateTime);
