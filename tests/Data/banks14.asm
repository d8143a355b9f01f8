; Banked registers through RP0 and RP1, common RAM, and INDF through FSR and IRP.
        list    p=16f877a
        #include <p16f877a.inc>
        org     0
        bsf     STATUS, RP0
        movlw   0x11
        movwf   0xA0            ; bank 1: 0xA0
        bsf     STATUS, RP1
        movlw   0x33
        movwf   0x1A0           ; bank 3: 0x1A0
        bcf     STATUS, RP0
        movlw   0x22
        movwf   0x120           ; bank 2: 0x120
        movlw   0x44
        movwf   0x70            ; common RAM, the same in every bank
        bcf     STATUS, RP1
        movlw   0xA0
        movwf   FSR
        movf    INDF, w         ; 0x11 from 0xA0
        movwf   0x20
        bsf     STATUS, IRP
        movlw   0x21
        movwf   FSR
        movlw   0x55
        movwf   INDF            ; 0x121 = 0x55
        movf    0x70, w
        movwf   0x21            ; 0x44
        goto    $
        end
